#!/bin/sh
# Stand-in file of the update server: the "new version" that the updater downloads and starts.
echo "updated program started in $(pwd)" > started.txt

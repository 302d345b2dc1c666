Imports System.Threading
Public Class UpDate
    Public DownloadDone As Boolean = False
    Private NoticUrl As String = ""
    Private fileListUrl As String = ""
    Private exename As String = ""
    ''' <summary>
    ''' Reads the notice page, the file list address and the program to start from updateset.xml,
    ''' then shows the notice page.
    ''' </summary>
    Private Sub UpDate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim doc As System.Xml.XmlDocument = myapi.CreatXML("updateset.xml", "UPDATE")
        NoticUrl = doc.SelectSingleNode("UPDATE/NoticUrl").InnerText
        fileListUrl = doc.SelectSingleNode("UPDATE/fileListUrl").InnerText
        exename = doc.SelectSingleNode("UPDATE/EXENAME").InnerText
        System.Net.ServicePointManager.DefaultConnectionLimit = 32
        WebBrowser1.Navigate(NoticUrl)
    End Sub
    ''' <summary>
    ''' Fetches the list, then handles each entry in turn: it checks the name, asks the server for
    ''' the length and date, and skips files whose local write time already equals that date. Any
    ''' other file is downloaded on a worker thread. Any failure re-enables the button and leaves
    ''' the program open.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Button1.Enabled = False
        Dim reByte() As Byte = Nothing
        Dim oCookie As New System.Net.CookieContainer
        Dim WEBUSE As New WebUSE
        Dim reStr As String = ""
        If WEBUSE.MySend_Recv("GET", fileListUrl, "", reByte, oCookie, reStr, False) Is Nothing Then
            MsgBox("更新失败!")
            Button1.Enabled = True
            Exit Sub
        End If
        ' Splitting on CR leaves each CRLF's line feed at the start of later elements. Element 0
        ' is a header, then URL and save-name lines alternate.
        Dim filelistArr() As String = reStr.Split(ControlChars.Cr)
        Dim i As Short
        Dim urlLine As Integer
        ' A header and three pairs give 7 elements, so urlLine is 1, 3 and 5. A trailing line
        ' break adds an eighth element, but Length - 2 = 6 still stops at 5.
        For urlLine = 1 To filelistArr.Length - 2 Step 2
            i = 1
StartFile:
            DownloadDone = False
            Label1.Text = (urlLine + 1) / 2 & "/" & (filelistArr.Length - 1) \ 2

            ProgressBar1.Value = 0
            Dim dobj As New downloadF
            dobj.durl = filelistArr(urlLine)
            If Not isInsideBase(filelistArr(urlLine + 1).Replace(ControlChars.Lf, "")) Then
                MsgBox("更新失败!")
                Button1.Enabled = True
                Exit Sub
            End If
            Dim serDate As Date
            dobj.filelen = WEBUSE.getFileLen(filelistArr(urlLine), serDate)
            If dobj.filelen = 0 Then
                MsgBox("文件不存在,更新失败!")
                Button1.Enabled = True
                Exit Sub
            End If
            ' A file stamped by an earlier run with this same server date is skipped.
            If serDate = getLastModify(filelistArr(urlLine + 1).Replace(ControlChars.Lf, "")) Then
                GoTo NextFile
            End If
            StepID.Text = "0/" & dobj.filelen
            ' byteGet pins the bar to this Maximum when more bytes arrive than the server's
            ' length.
            ProgressBar1.Maximum = Math.Max(dobj.filelen, 0)
            dobj.saveName = filelistArr(urlLine + 1)
            dobj.f = Me
            Dim t1 As New Thread(AddressOf dobj.Down)
            t1.Start()
            ' DoEvents lets byteGet's Invoke from the worker run on this thread; without it the
            ' worker blocks and DownloadDone never turns true. A thread that stops before the
            ' end-of-data call counts as a failed attempt: the first two failures restart at
            ' StartFile, and the third shows the timeout.
            While Not DownloadDone
                Application.DoEvents()
                If Not DownloadDone AndAlso t1.ThreadState = ThreadState.Stopped Then
                    DownloadDone = True
                    i += 1
                    If i <= 3 Then
                        GoTo StartFile
                    Else
                        MsgBox("更新超时,请稍后重试!")
                        Button1.Enabled = True
                        Exit Sub
                    End If
                End If
            End While
            ' This stamp is what lets the date check skip the file on the next run.
            setLastModify(filelistArr(urlLine + 1).Replace(ControlChars.Lf, ""), serDate)
NextFile:
        Next
        MsgBox("更新完成!确定后自动打开新版本程序!")
        Try
            Process.Start(exename)
        Catch ex As Exception

        End Try
        End
    End Sub
    ''' <summary>
    ''' With base /tmp/r/app/, ../x.txt resolves to /tmp/r/x.txt and is refused; the added separator
    ''' also keeps /tmp/r/appx out. A path that GetFullPath rejects returns False.
    ''' </summary>
    Private Function isInsideBase(ByVal path As String) As Boolean
        Dim baseDir As String = System.IO.Path.GetFullPath(System.IO.Directory.GetCurrentDirectory())
        If Not baseDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            baseDir &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim full As String
        Try
            full = System.IO.Path.GetFullPath(System.IO.Path.Combine(baseDir, path))
        Catch ex As Exception
            Return False
        End Try
        Return full.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
    End Function
    Private Function getLastModify(ByVal path As String) As Date
        Dim f As New System.IO.FileInfo(path)
        Return f.LastWriteTime
    End Function
    Private Function setLastModify(ByVal path As String, ByVal mdate As Date) As Boolean
        Dim f As New System.IO.FileInfo(path)
        Try
            f.LastWriteTime = mdate
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
Class downloadF
    Private WithEvents webUse As New WebUSE
    Dim reByte() As Byte = Nothing
    Dim oCookie As New System.Net.CookieContainer
    Dim reStr As String = ""
    Delegate Sub getfile(ByVal dat() As Byte, ByVal i As Integer)
    ''' <summary>
    ''' A positive count appends that many bytes; zero or less closes the file and sets
    ''' DownloadDone. Raising the bar past Maximum throws after the write, so the bar is pinned and
    ''' the data is kept.
    ''' </summary>
    Private Sub byteGet(ByVal dat() As Byte, ByVal i As Integer) Handles webUse.GetData
        If Me.f.InvokeRequired Then
            Dim dr As New getfile(AddressOf byteGet)
            f.Invoke(dr, dat, i)
        Else
            Try
                If i > 0 Then
                    saveFile.Write(dat, 0, i)
                    UpDate.ProgressBar1.Value += i
                    UpDate.StepID.Text = UpDate.ProgressBar1.Value & "/" & filelen
                    Console.WriteLine(UpDate.ProgressBar1.Value)
                Else
                    saveFile.Close()
                    UpDate.DownloadDone = True
                End If
            Catch ex As ArgumentException
                UpDate.ProgressBar1.Value = UpDate.ProgressBar1.Maximum
            End Try
        End If
    End Sub
    Public durl As String
    Public filelen As Integer
    Public f As Form
    Public saveFile As System.IO.FileStream
    Public saveName As String
    Public Sub Down()
        Try
            saveFile = New System.IO.FileStream(saveName.Replace(ControlChars.Lf, ""), IO.FileMode.Create, IO.FileAccess.Write)
            webUse.MySend_Recv("GET", durl, "", reByte, oCookie, reStr, True)
        Catch ex As Exception
            MsgBox("更新错误,请稍后重试!")
        Finally
            ' Closing here as well means a failed attempt does not hold the file open for the
            ' retry.
            If saveFile IsNot Nothing Then saveFile.Close()
        End Try
    End Sub

End Class

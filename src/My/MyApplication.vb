Namespace My
    ' 以下事件可用于 MyApplication:
    ' 
    ' Startup: 启动应用程序时引发。
    ' Shutdown: 关闭应用程序时引发。在释放所有应用程序窗体之后引发。
    '   如果应用程序异常终止，则不引发该事件。
    ' UnhandledException: 在应用程序遇到未经处理的异常时引发。
    ' StartupNextInstance: 在启动单实例应用程序，且该应用程序已处于活动状态时引发。
    ' NetworkAvailabilityChanged: 在连接或断开网络连接时引发。
    Partial Friend Class MyApplication

    End Class
End Namespace

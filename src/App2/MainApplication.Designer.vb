Namespace Global.App2
    ''' <summary>
    ''' The application framework settings that MainApplication's constructor applies.
    ''' </summary>
    Partial Friend NotInheritable Class MainApplication
        Private Const IS_SINGLE_INSTANCE As Boolean = False
        Private Const ENABLE_VISUAL_STYLES As Boolean = True
        Private Const SAVE_SETTINGS_ON_EXIT As Boolean = False
        Private Const SHUTDOWN_STYLE As Microsoft.VisualBasic.ApplicationServices.ShutdownMode = Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
    End Class
End Namespace

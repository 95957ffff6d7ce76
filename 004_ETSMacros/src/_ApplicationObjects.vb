Imports EnvDTE

Public Module _ApplicationObjects
    ''' <summary>
    ''' One value per context, set by Startup, cleared by Shutdown.
    ''' </summary>
    <ContextStatic()> Public DTE As _DTE
End Module

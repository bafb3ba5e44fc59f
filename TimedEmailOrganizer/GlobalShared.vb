Namespace TimedEmailOrganizerShared

    Public Module GlobalShared
        ' The one running rules engine window.
        Public m_myFrmTimer As frmTimer
    End Module

End Namespace

Namespace Global.ElnetoShared

    ' A mail folder as the folder picker hands it on.
    Public Class CFolder
        Public Property Name As String
        Public Property EntryId As String
        Public Property StoreId As String
    End Class

End Namespace

Namespace Rules
Public Class Setting

    Public Class Common
        Public Const EntityNameParent As String = "People"
        ''' <summary>
        ''' EntityName selects this library's feature definitions and fills the EntityName of trash
        ''' rows; EntityDescription titles the windows and error boxes.
        ''' </summary>
        Public Const EntityName As String = "Client"
        Public Const EntityDescription As String = "Clienti"
    End Class

    Public Class Archive
        ' The host's archive, as the SDK knows it.
        Public Shared ReadOnly Property StringConnection As String
            Get
                Return DataPLAN_SDK.Rules.DataAccess.StringConnection
            End Get
        End Property
    End Class

End Class
End Namespace

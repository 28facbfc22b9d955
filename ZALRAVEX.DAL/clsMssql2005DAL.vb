''' <summary>
''' Reuses all of clsMssqlDAL and adds a lazily created, shared clsMssql2005Make instance that
''' subclasses can reach.
''' </summary>
Friend Class clsMssql2005DAL
    Inherits clsMssqlDAL

    Private Shared _DBMake As clsMssql2005Make
    Protected Shared ReadOnly Property DBMake() As clsMssql2005Make
        Get
            If _DBMake Is Nothing Then
                _DBMake = New clsMssql2005Make
            End If
            Return _DBMake
        End Get
    End Property

End Class

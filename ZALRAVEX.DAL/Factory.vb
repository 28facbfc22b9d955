' Holds process-wide shared settings for the data layer and hands out a data-access object for the
' chosen database. GetDAL copies ConnectionStr into the chosen class's shared DefaultConnectionStr
' at call time. So ConnectionStr must be set before GetDAL is called, and later changes to it only
' reach a class on the next GetDAL call. GetDatabase infers the database kind from a connection
' string. The two field-name properties pass straight through to shared settings on clsDBMake.
Option Compare Text

Public Class Factory

#Region "Property"
    ''' <summary>
    ''' The default target is MSSQL, whereas GetDatabase falls back to MSSQL2005 when it cannot
    ''' tell.
    ''' </summary>
    Private Shared v_DataBase As Database = Database.MSSQL
    Public Shared Property Database() As Database
        Get
            Return v_DataBase
        End Get
        Set(ByVal Value As Database)
            v_DataBase = Value
        End Set
    End Property

    Private Shared v_ConnectionStr As String = ""
    Public Shared Property ConnectionStr() As String
        Get
            Return v_ConnectionStr
        End Get
        Set(ByVal Value As String)
            v_ConnectionStr = Value
        End Set
    End Property

    Private Shared v_OraclePackageName As String = "PROC_PACKAGE"
    Public Shared Property OraclePackageName() As String
        Get
            Return v_OraclePackageName
        End Get
        Set(ByVal Value As String)
            v_OraclePackageName = Value
        End Set
    End Property

    Private Shared v_CommandTimeOut As Integer = 80
    Public Shared Property CommandTimeOut() As Integer
        Get
            Return v_CommandTimeOut
        End Get
        Set(ByVal Value As Integer)
            v_CommandTimeOut = Value
        End Set
    End Property

    Public Shared Function GetDAL() As iDAL
        Return GetDAL(v_DataBase)
    End Function

    Public Shared Function GetDAL(ByVal p_Database As Database) As iDAL
        Select Case p_Database
            Case Database.MSSQL
                clsMssqlDAL.DefaultConnectionStr = v_ConnectionStr
                Return New clsMssqlDAL
            Case Database.MSSQL2005
                ' clsMssql2005DAL inherits clsMssqlDAL, so both SQL Server kinds are given their
                ' connection string through this same shared member.
                clsMssqlDAL.DefaultConnectionStr = v_ConnectionStr
                Return New clsMssql2005DAL
            Case Database.ORACLE
                clsOracleDAL.DefaultConnectionStr = v_ConnectionStr
                Return New clsOracleDAL
            Case Database.ACCESS
                clsAccessDAL.DefaultConnectionStr = v_ConnectionStr
                Return New clsAccessDAL
            ' Any value not listed above falls back to the 2005 implementation.
            Case Else
                Return New clsMssql2005DAL
        End Select
    End Function

    ''' <summary>
    ''' The checks run in order: a Jet OLE DB provider name means Access; otherwise a "Data Source"
    ''' key without "Database=" means Oracle; otherwise SQL Server 2005. An empty string also gives
    ''' SQL Server 2005. IndexOf is case-sensitive here even under Option Compare Text.
    ''' </summary>
    Public Shared Function GetDatabase(ByVal p_ConnectionStr As String) As Database
        Dim v_Database As Database = Database.MSSQL2005
        If p_ConnectionStr <> "" Then
            ' For example, "Provider=Microsoft.Jet.OLEDB;Data Source=a.mdb" finds the provider at
            ' index 9 and yields ACCESS.
            If p_ConnectionStr.IndexOf("Microsoft.Jet.OLEDB") > 0 Then
                v_Database = Database.ACCESS
            ElseIf p_ConnectionStr.IndexOf("Data Source") >= 0 And p_ConnectionStr.IndexOf("Database=") < 0 Then
                v_Database = Database.ORACLE
            End If
        End If
        Return v_Database
    End Function

    Public Shared Property Language() As String
        Get
            Return v_Language
        End Get
        Set(ByVal Value As String)
            v_Language = Value
        End Set
    End Property
    Private Shared v_Language As String = "CHS"

    Public Shared Property CreateDTFieldName() As String
        Get
            Return clsDBMake.CreateDTFieldName
        End Get
        Set(ByVal Value As String)
            ' Blank or whitespace-only values are ignored and the current name is kept; other
            ' values are stored trimmed.
            If Value.Trim <> "" Then
                clsDBMake.CreateDTFieldName = Value.Trim
            End If
        End Set
    End Property

    Public Shared Property UpdateDTFieldName() As String
        Get
            Return clsDBMake.UpdateDTFieldName
        End Get
        Set(ByVal Value As String)
            If Value.Trim <> "" Then
                clsDBMake.UpdateDTFieldName = Value.Trim
            End If
        End Set
    End Property
#End Region

End Class

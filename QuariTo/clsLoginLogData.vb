' Defines the tblLoginLog schema: one row per login attempt, with the user, workstation, success
' flag, login and logout times and error text. The parameterless constructor stores the key flag
' before calling SubBuildDataTables. That method reads the field to decide whether LineID becomes
' the primary key, and ClassName is set last. LoginLogTable returns the table by name.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports ZALRAVEX.DAL


<Serializable(), DebuggerNonUserCode(), System.ComponentModel.DesignerCategory("ZALRAVEX")> _
Public Class clsLoginLogData
    Inherits clsData

    '唯一码
    Private v_MakeKey As Boolean

#Region "表、字段定义"

    ''' <summary>
    ''' 表：tblLoginLog
    ''' 说明：用户登录日志
    ''' </summary>
    Public Const TB_LOGINLOG As String = "tblLoginLog"
    ''' <summary>
    ''' 字段：LineID
    ''' 说明：长序列号，标识列
    ''' </summary>
    Public Const LOGINLOG_LINEID As String = "LineID"
    ''' <summary>
    ''' 字段：UserID
    ''' 说明：用户id
    ''' </summary>
    Public Const LOGINLOG_USERID As String = "UserID"
    ''' <summary>
    ''' 字段：WorkStation
    ''' 说明：工作站名称
    ''' </summary>
    Public Const LOGINLOG_WORKSTATION As String = "WorkStation"
    ''' <summary>
    ''' 字段：LoginFlag
    ''' 说明：登录标识:0登录失败;1登录成功
    ''' </summary>
    Public Const LOGINLOG_LOGINFLAG As String = "LoginFlag"
    ''' <summary>
    ''' 字段：LogInDT
    ''' 说明：登录时间
    ''' </summary>
    Public Const LOGINLOG_LOGINDT As String = "LogInDT"
    ''' <summary>
    ''' 字段：ErrorInfo
    ''' 说明：错误信息:为了解决异常退出使得LogOutDT不能被赋值时，登录的时候判断上一次的登录时间与退出时间大小，如果前者大于后者，那么将上一次的退出时间改为此次的登录时间，并将上一次的错误信息改为“异常退出”。
    ''' </summary>
    Public Const LOGINLOG_ERRORINFO As String = "ErrorInfo"
    ''' <summary>
    ''' 字段：LogOutDT
    ''' 说明：退出时间
    ''' </summary>
    Public Const LOGINLOG_LOGOUTDT As String = "LogOutDT"

#End Region

    '定义
    Public ReadOnly Property LoginLogTable() As DataTable
        Get
            Return Tables(TB_LOGINLOG)
        End Get
    End Property


    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Deserialized instances skip SubBuildDataTables, so v_MakeKey stays False and neither the
        ' table nor ClassName is set here.
        MyBase.New(info, context)
    End Sub
    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(Optional ByVal p_MakeKey As Boolean = True)
        ' Must come before SubBuildDataTables, which reads v_MakeKey rather than its own
        ' parameter; swapping the two lines would always build the table without a key.
        v_MakeKey = p_MakeKey
        Call SubBuildDataTables(v_MakeKey)
        ClassName = "clsLoginLogData" '给类命名
    End Sub
    ''' <summary>
    ''' 定义表
    ''' </summary>
    ''' <param name="p_MakeKey">唯一码</param>
    Private Sub SubBuildDataTables(ByVal p_MakeKey As Boolean)
        Dim Table As DataTable
        Dim Columns As DataColumnCollection

        Table = New DataTable(TB_LOGINLOG)
        '添加字段
        Columns = Table.Columns
        Call Columns.Add(LOGINLOG_LINEID, GetType(System.Int64))
        Call Columns.Add(LOGINLOG_USERID, GetType(System.String))
        Call Columns.Add(LOGINLOG_WORKSTATION, GetType(System.String))
        Call Columns.Add(LOGINLOG_LOGINFLAG, GetType(System.Int32))
        Call Columns.Add(LOGINLOG_LOGINDT, GetType(System.DateTime))
        Call Columns.Add(LOGINLOG_ERRORINFO, GetType(System.String))
        Call Columns.Add(LOGINLOG_LOGOUTDT, GetType(System.DateTime))

        '设置默认值
        Table.Columns(LOGINLOG_USERID).DefaultValue = ""
        Table.Columns(LOGINLOG_WORKSTATION).DefaultValue = ""
        ' LoginFlag starts at 0, the failure value, so a successful login must set it to 1
        ' explicitly.
        Table.Columns(LOGINLOG_LOGINFLAG).DefaultValue = 0
        ' Now() is evaluated once while the table is built, so every row added later defaults to
        ' that construction time, not the moment the row is added.
        Table.Columns(LOGINLOG_LOGINDT).DefaultValue = Now()
        Table.Columns(LOGINLOG_ERRORINFO).DefaultValue = ""
        ' With the default seed 0 and step 1, the first new row gets LineID 0 and the next gets 1.
        ' LogOutDT has no default and stays DBNull until a logout is written.
        Table.Columns(LOGINLOG_LINEID).AutoIncrement = True

        If v_MakeKey Then
            With Table
                ' As the key, LineID becomes unique and non-null, so assigning a LineID that
                ' another row already uses throws a ConstraintException.
                .PrimaryKey = New DataColumn() {Table.Columns(LOGINLOG_LINEID)}
            End With
        End If

        Me.Tables.Add(Table)
    End Sub

End Class

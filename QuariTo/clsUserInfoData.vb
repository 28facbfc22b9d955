' Defines the tblUserInfo schema for user accounts: identity, password, status and admin flags,
' contact details, password-change timing, audit dates and a binary StampTime. The parameterless
' constructor stores the key flag, then SubBuildDataTables builds twenty columns with defaults.
' When the flag is set, that method also keys the table on UserID, and ClassName is set last.
' UserInfoTable looks the table up by name, and the serialization constructor only defers to the
' base.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports ZALRAVEX.DAL


<Serializable(), DebuggerNonUserCode(), System.ComponentModel.DesignerCategory("ZALRAVEX")> _
Public Class clsUserInfoData
    Inherits clsData

    '唯一码
    Private v_MakeKey As Boolean

#Region "表、字段定义"

    ''' <summary>
    ''' 表：tblUserInfo
    ''' 说明：用户信息
    ''' </summary>
    Public Const TB_USERINFO As String = "tblUserInfo"
    ''' <summary>
    ''' 字段：GenderName
    ''' 说明：性别名
    ''' </summary>
    Public Const USERINFO_GENDERNAME As String = "GenderName"
    ''' <summary>
    ''' 字段：UserID
    ''' 说明：用户ID
    ''' </summary>
    Public Const USERINFO_USERID As String = "UserID"
    ''' <summary>
    ''' 字段：Password
    ''' 说明：密码
    ''' </summary>
    Public Const USERINFO_PASSWORD As String = "Password"
    ''' <summary>
    ''' 字段：UserStatus
    ''' 说明：User状态
    ''' </summary>
    Public Const USERINFO_USERSTATUS As String = "UserStatus"
    ''' <summary>
    ''' 字段：AdminFlag
    ''' 说明：管理员标识
    ''' </summary>
    Public Const USERINFO_ADMINFLAG As String = "AdminFlag"
    ''' <summary>
    ''' 字段：UserName
    ''' 说明：用户呢名
    ''' </summary>
    Public Const USERINFO_USERNAME As String = "UserName"
    ''' <summary>
    ''' 字段：StaffID
    ''' 说明：员工ID
    ''' </summary>
    Public Const USERINFO_STAFFID As String = "StaffID"
    ''' <summary>
    ''' 字段：Gender
    ''' 说明：性别
    ''' </summary>
    Public Const USERINFO_GENDER As String = "Gender"
    ''' <summary>
    ''' 字段：Email
    ''' 说明：电子邮件
    ''' </summary>
    Public Const USERINFO_EMAIL As String = "Email"
    ''' <summary>
    ''' 字段：PhoneNo
    ''' 说明：电话号码
    ''' </summary>
    Public Const USERINFO_PHONENO As String = "PhoneNo"
    ''' <summary>
    ''' 字段：UserPosition
    ''' 说明：用户职务
    ''' </summary>
    Public Const USERINFO_USERPOSITION As String = "UserPosition"
    ''' <summary>
    ''' 字段：Dept
    ''' 说明：部门
    ''' </summary>
    Public Const USERINFO_DEPT As String = "Dept"
    ''' <summary>
    ''' 字段：AccountExpiredDT
    ''' 说明：帐号过期时间
    ''' </summary>
    Public Const USERINFO_ACCOUNTEXPIREDDT As String = "AccountExpiredDT"
    ''' <summary>
    ''' 字段：ChangeDays
    ''' 说明：更改密码周期
    ''' </summary>
    Public Const USERINFO_CHANGEDAYS As String = "ChangeDays"
    ''' <summary>
    ''' 字段：UpdatePassWordDT
    ''' 说明：密码更新时间
    ''' </summary>
    Public Const USERINFO_UPDATEPASSWORDDT As String = "UpdatePassWordDT"
    ''' <summary>
    ''' 字段：CreateDT
    ''' 说明：创建日期
    ''' </summary>
    Public Const USERINFO_CREATEDT As String = "CreateDT"
    ''' <summary>
    ''' 字段：StampTime
    ''' 说明：序列号
    ''' </summary>
    Public Const USERINFO_STAMPTIME As String = "StampTime"
    ''' <summary>
    ''' 字段：UpdateDT
    ''' 说明：更新日期
    ''' </summary>
    Public Const USERINFO_UPDATEDT As String = "UpdateDT"
    ''' <summary>
    ''' 字段：Operator
    ''' 说明：修改人员
    ''' </summary>
    Public Const USERINFO_OPERATOR As String = "Operator"
    ''' <summary>
    ''' 字段：Remark
    ''' 说明：备注
    ''' </summary>
    Public Const USERINFO_REMARK As String = "Remark"

#End Region

    '定义
    Public ReadOnly Property UserInfoTable() As DataTable
        Get
            Return Tables(TB_USERINFO)
        End Get
    End Property


    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Deserialization bypasses SubBuildDataTables, so neither v_MakeKey nor ClassName is set
        ' on this path.
        MyBase.New(info, context)
    End Sub
    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(Optional ByVal p_MakeKey As Boolean = True)
        ' Set before the build because SubBuildDataTables reads the field, not its parameter; with
        ' the lines swapped the key would never be added.
        v_MakeKey = p_MakeKey
        Call SubBuildDataTables(v_MakeKey)
        ClassName = "clsUserInfoData" '给类命名
    End Sub
    ''' <summary>
    ''' 定义表
    ''' </summary>
    ''' <param name="p_MakeKey">唯一码</param>
    Private Sub SubBuildDataTables(ByVal p_MakeKey As Boolean)
        Dim Table As DataTable
        Dim Columns As DataColumnCollection

        Table = New DataTable(TB_USERINFO)
        '添加字段
        Columns = Table.Columns
        ' GenderName is a text column next to the Int32 Gender column. It gets no default, so it
        ' stays DBNull on a new row unless the caller fills it.
        Call Columns.Add(USERINFO_GENDERNAME, GetType(System.String))
        Call Columns.Add(USERINFO_USERID, GetType(System.String))
        Call Columns.Add(USERINFO_PASSWORD, GetType(System.String))
        Call Columns.Add(USERINFO_USERSTATUS, GetType(System.Int32))
        Call Columns.Add(USERINFO_ADMINFLAG, GetType(System.Int32))
        Call Columns.Add(USERINFO_USERNAME, GetType(System.String))
        Call Columns.Add(USERINFO_STAFFID, GetType(System.String))
        ' Gender is Int32 while clsEnumGender returns text, so the default of 0 set below
        ' corresponds to the text "0" that Female returns.
        Call Columns.Add(USERINFO_GENDER, GetType(System.Int32))
        Call Columns.Add(USERINFO_EMAIL, GetType(System.String))
        Call Columns.Add(USERINFO_PHONENO, GetType(System.String))
        Call Columns.Add(USERINFO_USERPOSITION, GetType(System.String))
        Call Columns.Add(USERINFO_DEPT, GetType(System.String))
        ' AccountExpiredDT and UpdatePassWordDT have no default, so new rows hold DBNull in both,
        ' and any expiry or password-age check must handle that case.
        Call Columns.Add(USERINFO_ACCOUNTEXPIREDDT, GetType(System.DateTime))
        Call Columns.Add(USERINFO_CHANGEDAYS, GetType(System.Int32))
        Call Columns.Add(USERINFO_UPDATEPASSWORDDT, GetType(System.DateTime))
        Call Columns.Add(USERINFO_CREATEDT, GetType(System.DateTime))
        ' StampTime holds a byte array and has no default, so it is DBNull on every new row until
        ' a value is assigned.
        Call Columns.Add(USERINFO_STAMPTIME, GetType(Byte()))
        Call Columns.Add(USERINFO_UPDATEDT, GetType(System.DateTime))
        Call Columns.Add(USERINFO_OPERATOR, GetType(System.String))
        Call Columns.Add(USERINFO_REMARK, GetType(System.String))

        '设置默认值
        '用户ID
        Table.Columns(USERINFO_USERID).DefaultValue = ""
        '密码：无默认值，新用户的密码须明确设置
        Table.Columns(USERINFO_PASSWORD).DefaultValue = DBNull.Value
        'User状态
        Table.Columns(USERINFO_USERSTATUS).DefaultValue = 0
        '管理员标识：1是；0否
        Table.Columns(USERINFO_ADMINFLAG).DefaultValue = 0
        '用户呢名
        Table.Columns(USERINFO_USERNAME).DefaultValue = ""
        '员工ID
        Table.Columns(USERINFO_STAFFID).DefaultValue = ""
        '性别
        Table.Columns(USERINFO_GENDER).DefaultValue = 0
        '电子邮件
        Table.Columns(USERINFO_EMAIL).DefaultValue = ""
        '电话号码
        Table.Columns(USERINFO_PHONENO).DefaultValue = ""
        '用户职务
        Table.Columns(USERINFO_USERPOSITION).DefaultValue = ""
        '部门
        Table.Columns(USERINFO_DEPT).DefaultValue = ""
        '更改密码周期
        Table.Columns(USERINFO_CHANGEDAYS).DefaultValue = 0
        '创建日期
        Table.Columns(USERINFO_CREATEDT).DefaultValue = Now()
        '更新日期
        Table.Columns(USERINFO_UPDATEDT).DefaultValue = Now()
        '修改人员
        Table.Columns(USERINFO_OPERATOR).DefaultValue = ""
        '备注
        Table.Columns(USERINFO_REMARK).DefaultValue = ""

        ' The key uses UserID, which defaults to "". With the key on, only one row can keep the
        ' empty ID; a second row added without an ID throws ConstraintException.
        If v_MakeKey Then
            With Table
                .PrimaryKey = New DataColumn() {Table.Columns(USERINFO_USERID)}
            End With
        End If

        ' CreateDT and UpdateDT take Now() once while this method runs, so rows added later share
        ' the table's build time. The DBNull default on Password is not backed by AllowDBNull
        ' False, so the table itself still accepts a row with no password.
        Me.Tables.Add(Table)
    End Sub

End Class

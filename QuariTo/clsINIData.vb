' Builds a one-table schema named tblINI with seven text columns for company, serial number,
' expiry and similar registration values. The parameterless constructor records the key flag,
' builds the table and then sets ClassName. The serialization constructor only defers to the base.
' INITable looks the table up by name in the inherited Tables collection.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports ZALRAVEX.DAL


<Serializable(), DebuggerNonUserCode(), System.ComponentModel.DesignerCategory("ZALRAVEX")> _
Public Class clsINIData
    Inherits clsData

    '唯一码
    Private v_MakeKey As Boolean

#Region "表、字段定义"

    ''' <summary>
    ''' 表：tblINI
    ''' 说明：系统注册
    ''' </summary>
    Public Const TB_INI As String = "tblINI"
    ''' <summary>
    ''' 字段：CompanyName
    ''' 说明：公司名称
    ''' </summary>
    Public Const INI_COMPANYNAME As String = "CompanyName"
    ''' <summary>
    ''' 字段：CpuID
    ''' 说明：中央处理器编号
    ''' </summary>
    Public Const INI_CPUID As String = "CpuID"
    ''' <summary>
    ''' 字段：ExpirationDays
    ''' 说明：使用期限
    ''' </summary>
    Public Const INI_EXPIRATIONDAYS As String = "ExpirationDays"
    ''' <summary>
    ''' 字段：FirstDT
    ''' 说明：首次运行日期期
    ''' </summary>
    Public Const INI_FIRSTDT As String = "FirstDT"
    ''' <summary>
    ''' 字段：InKey
    ''' 说明：序列号验证信息
    ''' </summary>
    Public Const INI_INKEY As String = "InKey"
    ''' <summary>
    ''' 字段：MoAddress
    ''' 说明：电子邮件地址
    ''' </summary>
    Public Const INI_MOADDRESS As String = "MoAddress"
    ''' <summary>
    ''' 字段：SerialNo
    ''' 说明：序列号
    ''' </summary>
    Public Const INI_SERIALNO As String = "SerialNo"

#End Region

    '定义
    Public ReadOnly Property INITable() As DataTable
        Get
            ' Looks the table up by its constant name, so it finds only the table that
            ' SubBuildDataTables registered under TB_INI.
            Return Tables(TB_INI)
        End Get
    End Property


    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' This path neither calls SubBuildDataTables nor sets ClassName or v_MakeKey, so the table
        ' layout is whatever the base constructor restores from info.
        MyBase.New(info, context)
    End Sub
    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(Optional ByVal p_MakeKey As Boolean = True)
        v_MakeKey = p_MakeKey
        Call SubBuildDataTables(v_MakeKey)
        ClassName = "clsINIData" '给类命名
    End Sub
    ''' <summary>
    ''' 定义表
    ''' </summary>
    ''' <param name="p_MakeKey">唯一码</param>
    Private Sub SubBuildDataTables(ByVal p_MakeKey As Boolean)
        Dim Table As DataTable
        Dim Columns As DataColumnCollection

        Table = New DataTable(TB_INI)
        '添加字段
        Columns = Table.Columns
        Call Columns.Add(INI_COMPANYNAME, GetType(System.String))
        Call Columns.Add(INI_CPUID, GetType(System.String))
        ' ExpirationDays and FirstDT are typed as String, not as a number and a date, so callers
        ' must do any parsing into days or dates themselves.
        Call Columns.Add(INI_EXPIRATIONDAYS, GetType(System.String))
        Call Columns.Add(INI_FIRSTDT, GetType(System.String))
        Call Columns.Add(INI_INKEY, GetType(System.String))
        Call Columns.Add(INI_MOADDRESS, GetType(System.String)) '邮件地址
        Call Columns.Add(INI_SERIALNO, GetType(System.String))

        '设置默认值
        '公司名称
        Table.Columns(INI_COMPANYNAME).DefaultValue = ""
        '中央处理器编号
        Table.Columns(INI_CPUID).DefaultValue = ""
        '使用期限
        Table.Columns(INI_EXPIRATIONDAYS).DefaultValue = ""
        '首次运行日期期
        Table.Columns(INI_FIRSTDT).DefaultValue = ""
        '序列号验证信息
        Table.Columns(INI_INKEY).DefaultValue = ""
        '电子邮件地址
        Table.Columns(INI_MOADDRESS).DefaultValue = ""
        '序列号
        Table.Columns(INI_SERIALNO).DefaultValue = ""

        ' Every column defaults to an empty string, so a row added with NewRow holds "" rather
        ' than DBNull in each field. No primary key is set, so duplicate rows are accepted.
        Me.Tables.Add(Table)
    End Sub

End Class

' Defines tblUserMenu, a two-column text table that pairs a UserID with a MenuID. The
' parameterless constructor stores the key flag, builds the table and sets ClassName;
' UserMenuTable fetches it by name.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports ZALRAVEX.DAL


<Serializable(), DebuggerNonUserCode(), System.ComponentModel.DesignerCategory("ZALRAVEX")> _
Public Class clsUserMenuData
    Inherits clsData

    '唯一码
    Private v_MakeKey As Boolean

#Region "表、字段定义"

    ''' <summary>
    ''' 表：tblUserMenu
    ''' 说明：用户菜单
    ''' </summary>
    Public Const TB_USERMENU As String = "tblUserMenu"
    ''' <summary>
    ''' 字段：UserID
    ''' 说明：用户ID
    ''' </summary>
    Public Const USERMENU_USERID As String = "UserID"
    ''' <summary>
    ''' 字段：MenuID
    ''' 说明：子菜单ID
    ''' </summary>
    Public Const USERMENU_MENUID As String = "MenuID"

#End Region

    '定义
    Public ReadOnly Property UserMenuTable() As DataTable
        Get
            Return Tables(TB_USERMENU)
        End Get
    End Property


    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' This path leaves the table, v_MakeKey and ClassName to whatever the base deserialization
        ' provides.
        MyBase.New(info, context)
    End Sub
    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(Optional ByVal p_MakeKey As Boolean = True)
        v_MakeKey = p_MakeKey
        Call SubBuildDataTables(v_MakeKey)
        ClassName = "clsUserMenuData" '给类命名
    End Sub
    ''' <summary>
    ''' 定义表
    ''' </summary>
    ''' <param name="p_MakeKey">唯一码</param>
    Private Sub SubBuildDataTables(ByVal p_MakeKey As Boolean)
        Dim Table As DataTable
        Dim Columns As DataColumnCollection

        Table = New DataTable(TB_USERMENU)
        '添加字段
        Columns = Table.Columns
        Call Columns.Add(USERMENU_USERID, GetType(System.String))
        ' Neither column has a default and no primary key is set. New rows start with DBNull in
        ' both columns, and the same UserID and MenuID pair can be added twice.
        Call Columns.Add(USERMENU_MENUID, GetType(System.String))

        Me.Tables.Add(Table)
    End Sub

End Class

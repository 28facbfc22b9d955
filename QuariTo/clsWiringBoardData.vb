' Defines the tblWiringBoard schema for wiring boards: ID, code, name, car model, remark and
' create/update audit fields. The parameterless constructor stores the key flag first, because
' SubBuildDataTables reads that field to decide whether WiringBoardID becomes the primary key.
' ClassName is set afterward. WiringBoardTable fetches the table by its constant name, and the
' serialization constructor only passes through to the base.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports ZALRAVEX.DAL


<Serializable(), DebuggerNonUserCode(), System.ComponentModel.DesignerCategory("ZALRAVEX")> _
Public Class clsWiringBoardData
    Inherits clsData

    '唯一码
    Private v_MakeKey As Boolean

#Region "表、字段定义"

    ''' <summary>
    ''' 表：tblWiringBoard
    ''' 说明：接线工装
    ''' </summary>
    Public Const TB_WIRINGBOARD As String = "tblWiringBoard"
    ''' <summary>
    ''' 字段：WiringBoardID
    ''' 说明：接线工装ID
    ''' </summary>
    Public Const WIRINGBOARD_WIRINGBOARDID As String = "WiringBoardID"
    ''' <summary>
    ''' 字段：WiringBoardNo
    ''' 说明：接线工装编码
    ''' </summary>
    Public Const WIRINGBOARD_WIRINGBOARDNO As String = "WiringBoardNo"
    ''' <summary>
    ''' 字段：WiringBoardName
    ''' 说明：接线工装名称
    ''' </summary>
    Public Const WIRINGBOARD_WIRINGBOARDNAME As String = "WiringBoardName"
    ''' <summary>
    ''' 字段：CarMode
    ''' 说明：车型
    ''' </summary>
    Public Const WIRINGBOARD_CARMODE As String = "CarMode"
    ''' <summary>
    ''' 字段：Remark
    ''' 说明：备注
    ''' </summary>
    Public Const WIRINGBOARD_REMARK As String = "Remark"
    ''' <summary>
    ''' 字段：CreateDT
    ''' 说明：创建日期
    ''' </summary>
    Public Const WIRINGBOARD_CREATEDT As String = "CreateDT"
    ''' <summary>
    ''' 字段：Createor
    ''' 说明：创建者
    ''' </summary>
    Public Const WIRINGBOARD_CREATEOR As String = "Createor"
    ''' <summary>
    ''' 字段：UpdateDT
    ''' 说明：更新日期
    ''' </summary>
    Public Const WIRINGBOARD_UPDATEDT As String = "UpdateDT"
    ''' <summary>
    ''' 字段：Operator
    ''' 说明：修改人员
    ''' </summary>
    Public Const WIRINGBOARD_OPERATOR As String = "Operator"

#End Region

    '定义
    Public ReadOnly Property WiringBoardTable() As DataTable
        Get
            Return Tables(TB_WIRINGBOARD)
        End Get
    End Property


    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Deserialization bypasses SubBuildDataTables, leaving v_MakeKey False and ClassName unset
        ' on this path.
        MyBase.New(info, context)
    End Sub
    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(Optional ByVal p_MakeKey As Boolean = True)
        v_MakeKey = p_MakeKey
        Call SubBuildDataTables(v_MakeKey)
        ClassName = "clsWiringBoardData" '给类命名
    End Sub
    ''' <summary>
    ''' 定义表
    ''' </summary>
    ''' <param name="p_MakeKey">唯一码</param>
    Private Sub SubBuildDataTables(ByVal p_MakeKey As Boolean)
        Dim Table As DataTable
        Dim Columns As DataColumnCollection

        Table = New DataTable(TB_WIRINGBOARD)
        '添加字段
        Columns = Table.Columns
        ' WiringBoardID is the only column without a default, so a new row holds DBNull there
        ' until an ID is assigned.
        Call Columns.Add(WIRINGBOARD_WIRINGBOARDID, GetType(System.String))
        Call Columns.Add(WIRINGBOARD_WIRINGBOARDNO, GetType(System.String))
        Call Columns.Add(WIRINGBOARD_WIRINGBOARDNAME, GetType(System.String))
        Call Columns.Add(WIRINGBOARD_CARMODE, GetType(System.String))
        Call Columns.Add(WIRINGBOARD_REMARK, GetType(System.String))
        ' CreateDT and UpdateDT default below to Now() taken once at build time. A row added an
        ' hour after construction still shows the build time in both unless they are set.
        Call Columns.Add(WIRINGBOARD_CREATEDT, GetType(System.DateTime))
        Call Columns.Add(WIRINGBOARD_CREATEOR, GetType(System.String))
        Call Columns.Add(WIRINGBOARD_UPDATEDT, GetType(System.DateTime))
        Call Columns.Add(WIRINGBOARD_OPERATOR, GetType(System.String))

        '设置默认值
        '接线工装编码
        Table.Columns(WIRINGBOARD_WIRINGBOARDNO).DefaultValue = ""
        '接线工装名称
        Table.Columns(WIRINGBOARD_WIRINGBOARDNAME).DefaultValue = ""
        '车型
        Table.Columns(WIRINGBOARD_CARMODE).DefaultValue = ""
        '备注
        Table.Columns(WIRINGBOARD_REMARK).DefaultValue = ""
        '创建日期
        Table.Columns(WIRINGBOARD_CREATEDT).DefaultValue = Now()
        '创建者
        Table.Columns(WIRINGBOARD_CREATEOR).DefaultValue = ""
        '更新日期
        Table.Columns(WIRINGBOARD_UPDATEDT).DefaultValue = Now()
        '修改人员
        Table.Columns(WIRINGBOARD_OPERATOR).DefaultValue = ""

        If v_MakeKey Then
            With Table
                ' Keyed on WiringBoardID, the column becomes unique and non-null: a duplicate ID
                ' throws ConstraintException and a missing one throws NoNullAllowedException. The
                ' same column name appears in the material and link tables, but no relation is
                ' declared here, so nothing enforces that those IDs exist.
                .PrimaryKey = New DataColumn() {Table.Columns(WIRINGBOARD_WIRINGBOARDID)}
            End With
        End If

        Me.Tables.Add(Table)
    End Sub

End Class

' Defines the tblMaterial schema for materials: each row holds a WiringBoardID text column, a
' code, name, car model, remark and create/update audit fields. The parameterless constructor
' stores the key flag, and SubBuildDataTables then reads that field to decide whether MaterialID
' becomes the primary key. ClassName is set afterward. The serialization constructor passes
' straight to the base, and MaterialTable fetches the table by its constant name.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports ZALRAVEX.DAL


<Serializable(), DebuggerNonUserCode(), System.ComponentModel.DesignerCategory("ZALRAVEX")> _
Public Class clsMaterialData
    Inherits clsData

    '唯一码
    Private v_MakeKey As Boolean

#Region "表、字段定义"

    ''' <summary>
    ''' 表：tblMaterial
    ''' 说明：物料
    ''' </summary>
    Public Const TB_MATERIAL As String = "tblMaterial"
    ''' <summary>
    ''' 字段：MaterialID
    ''' 说明：物料ID
    ''' </summary>
    Public Const MATERIAL_MATERIALID As String = "MaterialID"
    ''' <summary>
    ''' 字段：WiringBoardID
    ''' 说明：接线工装ID
    ''' </summary>
    Public Const MATERIAL_WIRINGBOARDID As String = "WiringBoardID"
    ''' <summary>
    ''' 字段：MaterialNo
    ''' 说明：物料编码
    ''' </summary>
    Public Const MATERIAL_MATERIALNO As String = "MaterialNo"
    ''' <summary>
    ''' 字段：MaterialName
    ''' 说明：物料名称
    ''' </summary>
    Public Const MATERIAL_MATERIALNAME As String = "MaterialName"
    ''' <summary>
    ''' 字段：CarMode
    ''' 说明：车型
    ''' </summary>
    Public Const MATERIAL_CARMODE As String = "CarMode"
    ''' <summary>
    ''' 字段：Remark
    ''' 说明：备注
    ''' </summary>
    Public Const MATERIAL_REMARK As String = "Remark"
    ''' <summary>
    ''' 字段：CreateDT
    ''' 说明：创建日期
    ''' </summary>
    Public Const MATERIAL_CREATEDT As String = "CreateDT"
    ''' <summary>
    ''' 字段：Createor
    ''' 说明：创建者
    ''' </summary>
    Public Const MATERIAL_CREATEOR As String = "Createor"
    ''' <summary>
    ''' 字段：UpdateDT
    ''' 说明：更新日期
    ''' </summary>
    Public Const MATERIAL_UPDATEDT As String = "UpdateDT"
    ''' <summary>
    ''' 字段：Operator
    ''' 说明：修改人员
    ''' </summary>
    Public Const MATERIAL_OPERATOR As String = "Operator"

#End Region

    '定义
    Public ReadOnly Property MaterialTable() As DataTable
        Get
            Return Tables(TB_MATERIAL)
        End Get
    End Property


    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' This path sets neither the table, v_MakeKey nor ClassName; whatever the base restores
        ' from info is used as is.
        MyBase.New(info, context)
    End Sub
    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(Optional ByVal p_MakeKey As Boolean = True)
        ' The field is assigned first because SubBuildDataTables checks v_MakeKey, not the
        ' parameter it receives; reversing the order would always build the table without a key.
        v_MakeKey = p_MakeKey
        Call SubBuildDataTables(v_MakeKey)
        ClassName = "clsMaterialData" '给类命名
    End Sub
    ''' <summary>
    ''' 定义表
    ''' </summary>
    ''' <param name="p_MakeKey">唯一码</param>
    Private Sub SubBuildDataTables(ByVal p_MakeKey As Boolean)
        Dim Table As DataTable
        Dim Columns As DataColumnCollection

        Table = New DataTable(TB_MATERIAL)
        '添加字段
        Columns = Table.Columns
        ' MaterialID gets no default, so a new row holds DBNull there until the caller assigns an
        ' ID.
        Call Columns.Add(MATERIAL_MATERIALID, GetType(System.String))
        Call Columns.Add(MATERIAL_WIRINGBOARDID, GetType(System.String))
        Call Columns.Add(MATERIAL_MATERIALNO, GetType(System.String))
        Call Columns.Add(MATERIAL_MATERIALNAME, GetType(System.String))
        Call Columns.Add(MATERIAL_CARMODE, GetType(System.String))
        Call Columns.Add(MATERIAL_REMARK, GetType(System.String))
        Call Columns.Add(MATERIAL_CREATEDT, GetType(System.DateTime))
        Call Columns.Add(MATERIAL_CREATEOR, GetType(System.String))
        Call Columns.Add(MATERIAL_UPDATEDT, GetType(System.DateTime))
        Call Columns.Add(MATERIAL_OPERATOR, GetType(System.String))

        '设置默认值
        Table.Columns(MATERIAL_WIRINGBOARDID).DefaultValue = ""
        Table.Columns(MATERIAL_MATERIALNO).DefaultValue = ""
        Table.Columns(MATERIAL_MATERIALNAME).DefaultValue = ""
        Table.Columns(MATERIAL_CARMODE).DefaultValue = ""
        Table.Columns(MATERIAL_REMARK).DefaultValue = ""
        ' Both dates take Now() once at build time. On a fresh row, CreateDT and UpdateDT are
        ' therefore equal and show when the table was built, not when the row was added.
        Table.Columns(MATERIAL_CREATEDT).DefaultValue = Now()
        Table.Columns(MATERIAL_CREATEOR).DefaultValue = ""
        Table.Columns(MATERIAL_UPDATEDT).DefaultValue = Now()
        Table.Columns(MATERIAL_OPERATOR).DefaultValue = ""

        If v_MakeKey Then
            With Table
                ' As the primary key, MaterialID becomes unique and non-null. Adding a row without
                ' an ID throws NoNullAllowedException, and a repeated ID throws
                ' ConstraintException. With p_MakeKey False, neither check applies.
                .PrimaryKey = New DataColumn() {Table.Columns(MATERIAL_MATERIALID)}
            End With
        End If

        Me.Tables.Add(Table)
    End Sub

End Class

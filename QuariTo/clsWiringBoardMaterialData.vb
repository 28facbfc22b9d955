' Defines tblWiringBoardMaterial, a link table that pairs a WiringBoardID with a MaterialID and
' records when and by whom the link was created. The parameterless constructor stores the key flag
' first, because SubBuildDataTables reads that field to decide whether the pair becomes a
' composite key, and then sets ClassName. WiringBoardMaterialTable fetches the table by name.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports ZALRAVEX.DAL


<Serializable(), DebuggerNonUserCode(), System.ComponentModel.DesignerCategory("ZALRAVEX")> _
Public Class clsWiringBoardMaterialData
    Inherits clsData

    '唯一码
    Private v_MakeKey As Boolean

#Region "表、字段定义"

    ''' <summary>
    ''' 表：tblWiringBoardMaterial
    ''' 说明：接线工装与物料中间表
    ''' </summary>
    Public Const TB_WIRINGBOARDMATERIAL As String = "tblWiringBoardMaterial"
    ''' <summary>
    ''' 字段：WiringBoardID
    ''' 说明：接线工装ID
    ''' </summary>
    Public Const WIRINGBOARDMATERIAL_WIRINGBOARDID As String = "WiringBoardID"
    ''' <summary>
    ''' 字段：MaterialID
    ''' 说明：物料ID
    ''' </summary>
    Public Const WIRINGBOARDMATERIAL_MATERIALID As String = "MaterialID"
    ''' <summary>
    ''' 字段：CreateDT
    ''' 说明：创建日期
    ''' </summary>
    Public Const WIRINGBOARDMATERIAL_CREATEDT As String = "CreateDT"
    ''' <summary>
    ''' 字段：Createor
    ''' 说明：创建者
    ''' </summary>
    Public Const WIRINGBOARDMATERIAL_CREATEOR As String = "Createor"

#End Region

    '定义
    Public ReadOnly Property WiringBoardMaterialTable() As DataTable
        Get
            Return Tables(TB_WIRINGBOARDMATERIAL)
        End Get
    End Property


    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Deserialized instances skip SubBuildDataTables, so v_MakeKey and ClassName are not set
        ' on this path.
        MyBase.New(info, context)
    End Sub
    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(Optional ByVal p_MakeKey As Boolean = True)
        v_MakeKey = p_MakeKey
        Call SubBuildDataTables(v_MakeKey)
        ClassName = "clsWiringBoardMaterialData" '给类命名
    End Sub
    ''' <summary>
    ''' 定义表
    ''' </summary>
    ''' <param name="p_MakeKey">唯一码</param>
    Private Sub SubBuildDataTables(ByVal p_MakeKey As Boolean)
        Dim Table As DataTable
        Dim Columns As DataColumnCollection

        Table = New DataTable(TB_WIRINGBOARDMATERIAL)
        '添加字段
        Columns = Table.Columns
        ' Neither ID column has a default, so with the key on, both must be assigned before the
        ' row is added.
        Call Columns.Add(WIRINGBOARDMATERIAL_WIRINGBOARDID, GetType(System.String))
        Call Columns.Add(WIRINGBOARDMATERIAL_MATERIALID, GetType(System.String))
        Call Columns.Add(WIRINGBOARDMATERIAL_CREATEDT, GetType(System.DateTime))
        Call Columns.Add(WIRINGBOARDMATERIAL_CREATEOR, GetType(System.String))

        '设置默认值
        Table.Columns(WIRINGBOARDMATERIAL_CREATEDT).DefaultValue = Now()
        ' CreateDT takes Now() once at build time, so every link row added later shares that
        ' timestamp unless it is set explicitly.
        Table.Columns(WIRINGBOARDMATERIAL_CREATEOR).DefaultValue = ""

        If v_MakeKey Then
            With Table
                ' The key covers both columns together. Board "A" may link to materials "M1" and
                ' "M2", but adding ("A","M1") a second time throws ConstraintException, and each
                ' key column also becomes non-null.
                .PrimaryKey = New DataColumn() {Table.Columns(WIRINGBOARDMATERIAL_WIRINGBOARDID), _
                                                Table.Columns(WIRINGBOARDMATERIAL_MATERIALID)}
            End With
        End If

        Me.Tables.Add(Table)
    End Sub

End Class

' Defines tblWiringBoardMatchResult, with one row per match check between a wiring board and a
' material. Each row holds batch, flag, time, workstation and operator, plus five text columns for
' names such as CarMode and MatchFlagName. The parameterless constructor stores the key flag
' before SubBuildDataTables reads it to decide whether the auto-incremented LineID becomes the
' primary key, then sets ClassName. The serialization constructor only defers to the base, and
' WiringBoardMatchResultTable fetches the table by name.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports ZALRAVEX.DAL


<Serializable(), DebuggerNonUserCode(), System.ComponentModel.DesignerCategory("ZALRAVEX")> _
Public Class clsWiringBoardMatchResultData
    Inherits clsData

    '唯一码
    Private v_MakeKey As Boolean

#Region "表、字段定义"

    ''' <summary>
    ''' 表：tblWiringBoardMatchResult
    ''' 说明：作为大表使用（接线工装与物料的匹配结果表）
    ''' </summary>
    Public Const TB_WIRINGBOARDMATCHRESULT As String = "tblWiringBoardMatchResult"
    ''' <summary>
    ''' 字段：CarMode
    ''' 说明：车型
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_CARMODE As String = "CarMode"
    ''' <summary>
    ''' 字段：MatchFlagName
    ''' 说明：匹配状态名称
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_MATCHFLAGNAME As String = "MatchFlagName"
    ''' <summary>
    ''' 字段：MaterialName
    ''' 说明：物料名称
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_MATERIALNAME As String = "MaterialName"
    ''' <summary>
    ''' 字段：UserName
    ''' 说明：用户姓名
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_USERNAME As String = "UserName"
    ''' <summary>
    ''' 字段：WiringBoardName
    ''' 说明：接线工装名称
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_WIRINGBOARDNAME As String = "WiringBoardName"
    ''' <summary>
    ''' 字段：LineID
    ''' 说明：长序列号，标识列
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_LINEID As String = "LineID"
    ''' <summary>
    ''' 字段：BatchID
    ''' 说明：批产号
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_BATCHID As String = "BatchID"
    ''' <summary>
    ''' 字段：WiringBoardID
    ''' 说明：接线工装ID
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_WIRINGBOARDID As String = "WiringBoardID"
    ''' <summary>
    ''' 字段：MaterialID
    ''' 说明：物料ID
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_MATERIALID As String = "MaterialID"
    ''' <summary>
    ''' 字段：MatchFlag
    ''' 说明：匹配标识(0失败;1成功，缺省值是成功，是因为提交匹配数据时前台提供的是匹配失败数据，如果是匹配成功，是不提供数据的，以此来确定是匹配失败数据还是匹配成功数据，如果是匹配失败，那么一定有物料的。)
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_MATCHFLAG As String = "MatchFlag"
    ''' <summary>
    ''' 字段：MatchDT
    ''' 说明：匹配时间:更新班产单中的产品绑定工位的最后扫描时间，以此确定产品的工步位置
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_MATCHDT As String = "MatchDT"
    ''' <summary>
    ''' 字段：WorkStation
    ''' 说明：工作站名称
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_WORKSTATION As String = "WorkStation"
    ''' <summary>
    ''' 字段：Operator
    ''' 说明：修改人员
    ''' </summary>
    Public Const WIRINGBOARDMATCHRESULT_OPERATOR As String = "Operator"

#End Region

    '定义
    Public ReadOnly Property WiringBoardMatchResultTable() As DataTable
        Get
            Return Tables(TB_WIRINGBOARDMATCHRESULT)
        End Get
    End Property


    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' This path skips SubBuildDataTables, so neither v_MakeKey nor ClassName is set here.
        MyBase.New(info, context)
    End Sub
    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New(Optional ByVal p_MakeKey As Boolean = True)
        ' Assigned before the build because SubBuildDataTables tests the field, not its parameter.
        v_MakeKey = p_MakeKey
        Call SubBuildDataTables(v_MakeKey)
        ClassName = "clsWiringBoardMatchResultData" '给类命名
    End Sub
    ''' <summary>
    ''' 定义表
    ''' </summary>
    ''' <param name="p_MakeKey">唯一码</param>
    Private Sub SubBuildDataTables(ByVal p_MakeKey As Boolean)
        Dim Table As DataTable
        Dim Columns As DataColumnCollection

        Table = New DataTable(TB_WIRINGBOARDMATCHRESULT)
        '添加字段
        Columns = Table.Columns
        ' These five name columns get no defaults, so they stay DBNull on a new row unless the
        ' caller fills them.
        Call Columns.Add(WIRINGBOARDMATCHRESULT_CARMODE, GetType(System.String))
        Call Columns.Add(WIRINGBOARDMATCHRESULT_MATCHFLAGNAME, GetType(System.String))
        Call Columns.Add(WIRINGBOARDMATCHRESULT_MATERIALNAME, GetType(System.String))
        Call Columns.Add(WIRINGBOARDMATCHRESULT_USERNAME, GetType(System.String))
        Call Columns.Add(WIRINGBOARDMATCHRESULT_WIRINGBOARDNAME, GetType(System.String))
        Call Columns.Add(WIRINGBOARDMATCHRESULT_LINEID, GetType(System.Int64))
        Call Columns.Add(WIRINGBOARDMATCHRESULT_BATCHID, GetType(System.String))
        ' WiringBoardID has no default, unlike BatchID and MaterialID, so it is DBNull until
        ' assigned.
        Call Columns.Add(WIRINGBOARDMATCHRESULT_WIRINGBOARDID, GetType(System.String))
        Call Columns.Add(WIRINGBOARDMATCHRESULT_MATERIALID, GetType(System.String))
        ' MatchFlag is Int32, and its default below is 0, the value clsEnumMatchFlag.Fail returns
        ' as text, so a row records success only when 1 is written explicitly.
        Call Columns.Add(WIRINGBOARDMATCHRESULT_MATCHFLAG, GetType(System.Int32))
        ' The default below for MatchDT is Now() taken once at build time, so every row added
        ' without an explicit time shares that moment.
        Call Columns.Add(WIRINGBOARDMATCHRESULT_MATCHDT, GetType(System.DateTime))
        Call Columns.Add(WIRINGBOARDMATCHRESULT_WORKSTATION, GetType(System.String))
        ' Operator has no default, so it stays DBNull until set.
        Call Columns.Add(WIRINGBOARDMATCHRESULT_OPERATOR, GetType(System.String))

        '设置默认值
        '批产号
        Table.Columns(WIRINGBOARDMATCHRESULT_BATCHID).DefaultValue = ""
        '物料ID
        Table.Columns(WIRINGBOARDMATCHRESULT_MATERIALID).DefaultValue = ""
        '匹配标识(0失败;1成功)
        Table.Columns(WIRINGBOARDMATCHRESULT_MATCHFLAG).DefaultValue = 0
        '匹配时间:更新班产单中的产品绑定工位的最后扫描时间，以此确定产品的工步位置
        Table.Columns(WIRINGBOARDMATCHRESULT_MATCHDT).DefaultValue = Now()
        '工作站名称
        Table.Columns(WIRINGBOARDMATCHRESULT_WORKSTATION).DefaultValue = ""
        ' Starting from the default seed 0 and step 1, rows added in order get LineID 0, 1, 2 and
        ' so on.
        Table.Columns(WIRINGBOARDMATCHRESULT_LINEID).AutoIncrement = True

        If v_MakeKey Then
            With Table
                ' Keyed on LineID, the column is unique and non-null. Rows that take the
                ' auto-incremented value do not clash, but assigning a used LineID by hand throws
                ' ConstraintException.
                .PrimaryKey = New DataColumn() {Table.Columns(WIRINGBOARDMATCHRESULT_LINEID)}
            End With
        End If

        Me.Tables.Add(Table)
    End Sub

End Class

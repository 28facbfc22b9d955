' Two DataSet subclasses each build one table in their constructor and hand it out by name. The
' first holds field descriptions keyed by class, table and field name; the second holds key/value
' parameter rows. Column and table names are public constants, so callers use the same strings
' that built the schema. Construction sets the key flag, then SubBuildDataTables adds the columns
' and their defaults, optionally sets a primary key, and attaches the table. The properties then
' look the table up by its constant name.
Option Compare Text
Option Explicit On
Option Strict On

#Region "EmployeeData"

''' <summary>
''' DataSet whose single table describes fields, such as their types, lengths, null and range
''' settings, links to other tables, and regex checks with warning texts.
''' </summary>
<Serializable(), System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.DesignerCategory("ZALRAVEX")> <CLSCompliant(True)> Public Class clsDDClassInfoData
    Inherits DataSet

    ''' <summary>
    ''' SubBuildDataTables reads this field rather than its own parameter, so the constructor must
    ''' assign it before calling that method.
    ''' </summary>
    Private v_MakeKey As Boolean
    ''' <summary>
    ''' Backing store for QueryTableName; no member of this class reads it, and it stays Nothing
    ''' until a caller sets it.
    ''' </summary>
    Private v_QueryTableName As String

    'Table Name Definition
    Public Const TB_DDCLASSINFO As String = "zdDDClassInfo"

    'Fields Name Definition
    Public Const DDCLASSINFO_CLASSNAME As String = "ClassName"
    Public Const DDCLASSINFO_TABLENAME As String = "TableName"
    Public Const DDCLASSINFO_FIELDNAME As String = "FieldName"
    Public Const DDCLASSINFO_SORTNO As String = "SortNo"
    Public Const DDCLASSINFO_FIELDDES As String = "FieldDes"
    Public Const DDCLASSINFO_FIELDDES1 As String = "FieldDes1"
    Public Const DDCLASSINFO_FIELDDES2 As String = "FieldDes2"
    Public Const DDCLASSINFO_FIELDTYPE As String = "FieldType"
    Public Const DDCLASSINFO_VBTYPE As String = "VBType"
    Public Const DDCLASSINFO_ISDBFIELD As String = "IsDBField"
    Public Const DDCLASSINFO_FIELDLEN As String = "FieldLen"
    Public Const DDCLASSINFO_ISENABLENULL As String = "IsEnableNull"
    Public Const DDCLASSINFO_MINVALUE As String = "MinValue"
    Public Const DDCLASSINFO_MAXVALUE As String = "MaxValue"
    Public Const DDCLASSINFO_ISPRIMARY As String = "IsPrimary"
    Public Const DDCLASSINFO_ISIDENTITY As String = "IsIdentity"
    Public Const DDCLASSINFO_DEFAULTVALUE As String = "DefaultValue"
    Public Const DDCLASSINFO_TABLEKEY As String = "TableKey"
    Public Const DDCLASSINFO_LINKTABLENAME As String = "LinkTableName"
    Public Const DDCLASSINFO_LINKTABLEKEY As String = "LinkTableKey"
    Public Const DDCLASSINFO_LINKDES As String = "LinkDes"
    Public Const DDCLASSINFO_LINKCONDITION As String = "LinkCondition"
    Public Const DDCLASSINFO_LINKSORTFIELD As String = "LinkSortField"
    Public Const DDCLASSINFO_REMARK As String = "Remark"
    Public Const DDCLASSINFO_REGEXSTRING As String = "RegexString"
    Public Const DDCLASSINFO_REGEXWARN As String = "RegexWarn"
    Public Const DDCLASSINFO_REGEXWARN1 As String = "RegexWarn1"
    Public Const DDCLASSINFO_REGEXWARN2 As String = "RegexWarn2"


#Region "Constructor..........................................................................................."

    ''' <summary>
    ''' Serialization path: the base DataSet restores the tables from the serialized data,
    ''' SubBuildDataTables is not called, and v_MakeKey is left False.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        'This constructor is used during remoting and when remoting for internal operations.

        MyBase.New(info, context)

    End Sub

    ''' <summary>
    ''' With the default of True, the table gets its three-column primary key; passing False allows
    ''' duplicate or empty keys.
    ''' </summary>
    Public Sub New(Optional ByVal p_MakeKey As Boolean = True)
        'Create and configure dataset
        Try
            Me.v_MakeKey = p_MakeKey
            ' Must run after v_MakeKey is set, because the key decision is taken from that field.
            SubBuildDataTables(Me.v_MakeKey)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

#End Region 'Constructor ......................................................................................

#Region "SubBuildDataTables....................................................................................."

    ''' <summary>
    ''' Builds the columns, then their defaults, then the optional key, and attaches the table last,
    ''' so that MainTable finds a fully configured table.
    ''' </summary>
    Private Sub SubBuildDataTables(ByVal p_MakeKey As Boolean)
        Dim dt As DataTable
        Dim c As DataColumnCollection

        dt = New DataTable(TB_DDCLASSINFO)
        c = dt.Columns
        c.Add(DDCLASSINFO_CLASSNAME, GetType(String))
        c.Add(DDCLASSINFO_TABLENAME, GetType(String))
        c.Add(DDCLASSINFO_FIELDNAME, GetType(String))
        ' SortNo is the only Integer column; the flag columns below use Short.
        c.Add(DDCLASSINFO_SORTNO, GetType(Integer))
        c.Add(DDCLASSINFO_FIELDDES, GetType(String))
        c.Add(DDCLASSINFO_FIELDDES1, GetType(String))
        c.Add(DDCLASSINFO_FIELDDES2, GetType(String))
        c.Add(DDCLASSINFO_FIELDTYPE, GetType(String))
        c.Add(DDCLASSINFO_VBTYPE, GetType(String))
        c.Add(DDCLASSINFO_ISDBFIELD, GetType(Short))
        ' FieldLen is held as text, and its default below is the string "0" rather than a number.
        c.Add(DDCLASSINFO_FIELDLEN, GetType(String))
        c.Add(DDCLASSINFO_ISPRIMARY, GetType(Short))
        c.Add(DDCLASSINFO_ISIDENTITY, GetType(Short))
        c.Add(DDCLASSINFO_DEFAULTVALUE, GetType(String))
        c.Add(DDCLASSINFO_TABLEKEY, GetType(String))
        c.Add(DDCLASSINFO_LINKTABLENAME, GetType(String))
        c.Add(DDCLASSINFO_LINKTABLEKEY, GetType(String))
        c.Add(DDCLASSINFO_LINKDES, GetType(String))
        c.Add(DDCLASSINFO_LINKCONDITION, GetType(String))
        c.Add(DDCLASSINFO_LINKSORTFIELD, GetType(String))
        c.Add(DDCLASSINFO_REMARK, GetType(String))
        c.Add(DDCLASSINFO_ISENABLENULL, GetType(String))
        c.Add(DDCLASSINFO_MINVALUE, GetType(String))
        c.Add(DDCLASSINFO_MAXVALUE, GetType(String))
        c.Add(DDCLASSINFO_REGEXSTRING, GetType(String))
        c.Add(DDCLASSINFO_REGEXWARN, GetType(String))
        c.Add(DDCLASSINFO_REGEXWARN1, GetType(String))
        c.Add(DDCLASSINFO_REGEXWARN2, GetType(String))

        c = Nothing

        ' These defaults fill every column of a row made by NewRow, so unset fields read as "" or
        ' 0 instead of DBNull.
        With dt
            .Columns(DDCLASSINFO_CLASSNAME).DefaultValue = ""
            .Columns(DDCLASSINFO_TABLENAME).DefaultValue = ""
            .Columns(DDCLASSINFO_FIELDNAME).DefaultValue = ""
            .Columns(DDCLASSINFO_SORTNO).DefaultValue = 0
            .Columns(DDCLASSINFO_FIELDDES).DefaultValue = ""
            .Columns(DDCLASSINFO_FIELDDES1).DefaultValue = ""
            .Columns(DDCLASSINFO_FIELDDES2).DefaultValue = ""
            .Columns(DDCLASSINFO_FIELDTYPE).DefaultValue = ""
            .Columns(DDCLASSINFO_VBTYPE).DefaultValue = ""
            .Columns(DDCLASSINFO_ISDBFIELD).DefaultValue = 0
            .Columns(DDCLASSINFO_FIELDLEN).DefaultValue = "0"
            .Columns(DDCLASSINFO_ISPRIMARY).DefaultValue = 0
            .Columns(DDCLASSINFO_ISIDENTITY).DefaultValue = 0
            .Columns(DDCLASSINFO_DEFAULTVALUE).DefaultValue = ""
            .Columns(DDCLASSINFO_TABLEKEY).DefaultValue = ""
            .Columns(DDCLASSINFO_LINKTABLENAME).DefaultValue = ""
            .Columns(DDCLASSINFO_LINKTABLEKEY).DefaultValue = ""
            .Columns(DDCLASSINFO_LINKDES).DefaultValue = ""
            .Columns(DDCLASSINFO_LINKCONDITION).DefaultValue = ""
            .Columns(DDCLASSINFO_LINKSORTFIELD).DefaultValue = ""
            .Columns(DDCLASSINFO_REMARK).DefaultValue = ""
            .Columns(DDCLASSINFO_ISENABLENULL).DefaultValue = 0
            .Columns(DDCLASSINFO_MINVALUE).DefaultValue = ""
            .Columns(DDCLASSINFO_MAXVALUE).DefaultValue = ""
            .Columns(DDCLASSINFO_REGEXSTRING).DefaultValue = ""
            .Columns(DDCLASSINFO_REGEXWARN).DefaultValue = ""
            .Columns(DDCLASSINFO_REGEXWARN1).DefaultValue = ""
            .Columns(DDCLASSINFO_REGEXWARN2).DefaultValue = ""

        End With

        ' A composite key on ClassName, TableName and FieldName makes the three columns non-null
        ' and unique together, and Rows.Find then needs all three values in that order. DataSet
        ' comparisons are case-insensitive by default, so ("A","T","F") and ("a","t","f") collide
        ' as duplicates.
        If Me.v_MakeKey Then
            With dt
                .PrimaryKey = New DataColumn() {dt.Columns(DDCLASSINFO_CLASSNAME), _
                    dt.Columns(DDCLASSINFO_TABLENAME), _
                    dt.Columns(DDCLASSINFO_FIELDNAME) _
                    }
            End With
        End If
        ' The table is looked up later only by the name TB_DDCLASSINFO, so renaming it breaks
        ' every property below.
        Me.Tables.Add(dt)
    End Sub

#End Region 'SubBuildDataTables................................................................................

#Region "Property Let/Set/Get.................................................................................."

    ''' <summary>
    ''' Returns the same DataTable instance as zdDDClassInfo.
    ''' </summary>
    Public ReadOnly Property MainTable() As DataTable
        Get
            Return Me.Tables(TB_DDCLASSINFO)
        End Get
    End Property

    ''' <summary>
    ''' Second accessor for the same table, named after the table itself.
    ''' </summary>
    Public ReadOnly Property zdDDClassInfo() As DataTable
        Get
            Return Me.Tables(TB_DDCLASSINFO)
        End Get
    End Property

    ''' <summary>
    ''' Rows.Count also counts rows marked Deleted until AcceptChanges runs.
    ''' </summary>
    Public ReadOnly Property MainTableRowCount() As Integer
        Get
            Return Me.Tables(TB_DDCLASSINFO).Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' Plain stored value: nothing in this class reads or checks it.
    ''' </summary>
    Public Property QueryTableName() As String
        Get
            Return Me.v_QueryTableName
        End Get
        Set(ByVal Value As String)
            Me.v_QueryTableName = Value
        End Set
    End Property

#End Region 'Property Let/Set/Get..............................................................................

End Class

''' <summary>
''' DataSet holding one parameter table of key, value and sort number, with the key optionally
''' unique.
''' </summary>
<Serializable()> <CLSCompliant(True)> <System.ComponentModel.DesignerCategory("ZALRAVEX")> <System.Diagnostics.DebuggerNonUserCode()> Public Class clsParaData
    Inherits DataSet

    ''' <summary>
    ''' As in the class above, SubBuildDataTables reads this field, so it is set first in the
    ''' constructor.
    ''' </summary>
    Private v_MakeKey As Boolean
    'Table Name Definition
    Public Const TB_PARA As String = "tblPara"
    'Fields Name Definition
    Public Const PARA_PARAKEY As String = "ParaKey"
    Public Const PARA_PARAVALUE As String = "ParaValue"
    Public Const PARA_PARASORTNO As String = "ParaSortNo"

#Region "Constructor..........................................................................................."

    ''' <summary>
    ''' Restores tables from serialized data without rebuilding the schema or setting v_MakeKey.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        'This constructor is used during remoting and when remoting for internal operations.
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Unlike the other class, any exception from building the table passes straight to the caller.
    ''' </summary>
    Public Sub New(Optional ByVal p_MakeKey As Boolean = True)
        'Create and configure dataset
        Me.v_MakeKey = p_MakeKey
        SubBuildDataTables(Me.v_MakeKey)
    End Sub

#End Region 'Constructor ......................................................................................

#Region "SubBuildDataTables....................................................................................."

    ''' <summary>
    ''' Same steps as the other class: add the columns, set the defaults, add the optional key, then
    ''' attach the table.
    ''' </summary>
    Private Sub SubBuildDataTables(ByVal p_MakeKey As Boolean)
        Dim dt As DataTable
        Dim c As DataColumnCollection

        dt = New DataTable(TB_PARA)
        c = dt.Columns
        ' ParaKey gets no default, so a new row holds DBNull here; when the key is set, such a row
        ' fails on Add until a key is assigned.
        c.Add(PARA_PARAKEY, GetType(String))
        c.Add(PARA_PARAVALUE, GetType(String))
        ' ParaSortNo is a String column, so sorting on it compares text: "10" sorts before "2".
        c.Add(PARA_PARASORTNO, GetType(String))
        c = Nothing

        With dt
            .Columns(PARA_PARAVALUE).DefaultValue = ""
            ' New rows get the sort text "1", so rows added without a value all share the same
            ' sort position.
            .Columns(PARA_PARASORTNO).DefaultValue = "1"
        End With

        If Me.v_MakeKey Then
            With dt
                ' A single-column key makes ParaKey unique and non-null, and lets Rows.Find take
                ' one key value.
                .PrimaryKey = New DataColumn() {dt.Columns(PARA_PARAKEY)}
            End With
        End If
        ' Attached last, so MainTable only ever sees the finished table.
        Me.Tables.Add(dt)
    End Sub

#End Region 'SubBuildDataTables................................................................................

#Region "Property Let/Set/Get.................................................................................."

    ''' <summary>
    ''' Looks the table up by TB_PARA on each call, not through a cached field.
    ''' </summary>
    Public ReadOnly Property MainTable() As DataTable
        Get
            Return Me.Tables(TB_PARA)
        End Get
    End Property

    ''' <summary>
    ''' Counts rows in every state, including Deleted rows that have not yet been accepted.
    ''' </summary>
    Public ReadOnly Property MainTableRowCount() As Integer
        Get
            Return Me.Tables(TB_PARA).Rows.Count
        End Get
    End Property

#End Region 'Property Let/Set/Get..............................................................................

End Class
#End Region 'clsParaData.....................................................................................................

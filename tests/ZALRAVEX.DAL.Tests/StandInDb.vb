Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh SQLite file for each test, made the current database of Factory, and the small
''' dictionary and tables of the orders used by the DAL tests.
''' </summary>
Public Module StandInDb

    Public Function NewDatabase(ByVal p_Database As Database, ByVal ParamArray p_Script() As String) As iDAL
        Factory.Database = p_Database
        Factory.ConnectionStr = "Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db") & ";Initial Catalog=Orders;User ID=sa"
        Dim v_DAL As iDAL = Factory.GetDAL()
        For Each v_SQL As String In p_Script
            v_DAL.ExecSQLNonQuery(New clsParaPackage(v_SQL))
        Next
        Return v_DAL
    End Function

    ''' <summary>
    ''' Orders with a link to their department, dictionary rows with SqlDbType codes.
    ''' </summary>
    Public Function NewMssql(Optional ByVal p_Database As Database = Database.MSSQL) As iDAL
        Return NewDatabase(p_Database,
            "create table zdDDClassInfo (ClassName varchar(50), TableName varchar(50), FieldName varchar(50), SortNo int, FieldType varchar(10), VBType varchar(50)," &
            " IsDBField smallint default 1, FieldLen varchar(10) default '50', IsPrimary smallint default 0, IsIdentity smallint default 0," &
            " TableKey varchar(50) default '', LinkTableName varchar(50) default '', LinkTableKey varchar(50) default '', LinkDes varchar(50) default '', LinkCondition varchar(200) default '')",
            "insert into zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsPrimary, IsIdentity) values" &
            " ('clsOrder', 'tblOrder', 'LineID', 1, '8', 'System.Int32', 0, 1), ('clsOrder', 'tblOrder', 'OrderNo', 2, '22', 'System.String', 1, 0)," &
            " ('clsOrder', 'tblOrder', 'DeptID', 3, '22', 'System.String', 0, 0), ('clsOrder', 'tblOrder', 'Amount', 5, '5', 'System.Decimal', 0, 0)," &
            " ('clsOrder', 'tblOrder', 'OrderDT', 6, '4', 'System.DateTime', 0, 0), ('clsOrder', 'tblOrder', 'UpdateDT', 7, '4', 'System.DateTime', 0, 0)",
            "insert into zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, TableKey, LinkTableName, LinkTableKey, LinkDes)" &
            " values ('clsOrder', 'tblOrder', 'DeptName', 4, '22', 'System.String', 'DeptID', 'tblDept', 'DeptID', 'DeptName')",
            "create table tblDept (DeptID varchar(10) primary key, DeptName varchar(50))",
            "create table tblOrder (LineID int IDENTITY(1,1) NOT NULL, OrderNo varchar(10) primary key, DeptID varchar(10), Amount decimal(18,2), OrderDT datetime, UpdateDT datetime)",
            "insert into tblDept values ('D1', 'Sales'); insert into tblDept values ('D2', 'Plant')",
            "insert into tblOrder (OrderNo, DeptID, Amount, OrderDT) values ('A1', 'D1', 10, '2024-01-05 09:30:00'), ('A2', 'D1', 20, '2024-01-06 00:00:00'), ('A3', 'D2', 5, '2024-01-05 17:00:00')")
    End Function

    ''' <summary>
    ''' A clsOrder set with one tblOrder table of the given columns, as a caller builds it.
    ''' </summary>
    Public Function NewOrders(ByVal ParamArray p_Columns() As String) As clsData
        Dim v_Data As New clsData
        v_Data.ClassName = "clsOrder"
        Dim v_Table As DataTable = v_Data.Tables.Add("tblOrder")
        For Each v_Column As String In p_Columns
            Select Case v_Column
                Case "LineID" : v_Table.Columns.Add(v_Column, GetType(Integer))
                Case "Amount" : v_Table.Columns.Add(v_Column, GetType(Decimal))
                Case "OrderDT", "UpdateDT" : v_Table.Columns.Add(v_Column, GetType(Date))
                Case Else : v_Table.Columns.Add(v_Column, GetType(String))
            End Select
        Next
        Return v_Data
    End Function

    Public Function AllOrders(ByVal p_DAL As iDAL) As DataTable
        Dim v_Data As clsData = NewOrders("LineID", "OrderNo", "DeptID", "DeptName", "Amount", "OrderDT", "UpdateDT")
        Dim v_Where As New clsWhere
        v_Where.OrderBy = "OrderNo"
        p_DAL.LoadData(v_Where, v_Data)
        Return v_Data.Tables(0)
    End Function

    Public Function Scalar(ByVal p_DAL As iDAL, ByVal p_SQL As String) As Object
        Dim v_Data As New DataSet
        p_DAL.ExecSQL(New clsParaPackage(p_SQL), v_Data)
        Return v_Data.Tables(0).Rows(0)(0)
    End Function

    Public Function Para(ByVal p_Name As String, ByVal p_Value As Object, Optional ByVal p_Direction As ParameterDirection = ParameterDirection.Input) As clsPara
        Dim v_Para As New clsPara
        v_Para.Name = p_Name
        v_Para.Value = p_Value
        v_Para.Direction = p_Direction
        v_Para.Size = 100
        Return v_Para
    End Function

End Module

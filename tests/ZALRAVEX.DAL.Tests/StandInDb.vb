<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh SQLite file for each test, made the current database of Factory, with the small
''' dictionary and tables of the orders used by the DAL tests.
''' </summary>
Public Module StandInDb

    ''' <summary>
    ''' Points the shared Factory at the given server, then runs each script string as one non-query
    ''' in the given order, so later statements can use tables made by earlier ones; the tests then
    ''' work through the returned DAL.
    ''' </summary>
    Public Function NewDatabase(ByVal p_Database As Database, ByVal ParamArray p_Script() As String) As iDAL
        ' Factory.Database and ConnectionStr are shared settings that GetDAL reads, so they must
        ' be set before it is called; two tests running at once would overwrite each other's
        ' settings, which is why test parallelization is switched off for the assembly.
        Factory.Database = p_Database
        ' A new GUID in the N format (32 hex digits, no dashes) names the file in the temp folder,
        ' so each call gets a database that no earlier test has touched.
        Factory.ConnectionStr = "Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db") & ";Initial Catalog=Orders;User ID=sa"
        Dim v_DAL As iDAL = Factory.GetDAL()
        For Each v_SQL As String In p_Script
            v_DAL.ExecSQLNonQuery(New clsParaPackage(v_SQL))
        Next
        Return v_DAL
    End Function

    ''' <summary>
    ''' Orders with a link to their department. FieldType holds the codes of the server's own type
    ''' enum (String, Integer, Decimal, Date); Oracle leaves LinkTableName NULL where there is no
    ''' link, and inserts, updates and deletes through its package procedures. Only SQL Server's
    ''' table has the identity column LineID.
    ''' </summary>
    Public Function NewOrdersDatabase(ByVal p_Database As Database) As iDAL
        ' Index 0 is used for every String field, 1 only for the SQL Server LineID, 2 for Amount
        ' and 3 for both dates; SQL Server's codes are the default, replaced for Oracle and
        ' Access.
        Dim v_Codes As Integer() = {22, 8, 5, 4}
        If p_Database = Database.ORACLE Then v_Codes = {22, 28, 13, 6}
        If p_Database = Database.ACCESS Then v_Codes = {200, 3, 14, 7}
        ' Goes into LinkTableName for fields with no link: SQL NULL on Oracle, an empty string on
        ' every other server.
        Dim v_NoLink As String = If(p_Database = Database.ORACLE, "null", "''")
        Dim v_IsMssql As Boolean = (p_Database = Database.MSSQL OrElse p_Database = Database.MSSQL2005)
        ' Template for one more dictionary row: {0} is the field name, {1} SortNo, {2} the type
        ' code, {3} the .NET type name after System. and {4} IsPrimary, with IsIdentity fixed at
        ' 0. For OrderNo on SQL Server it yields ('clsOrder', 'tblOrder', 'OrderNo', 2, '22',
        ' 'System.String', 1, 0, '').
        Dim v_Row As String = ", ('clsOrder', 'tblOrder', '{0}', {1}, '{2}', 'System.{3}', {4}, 0, " & v_NoLink & ")"
        ' Order matters here: the dictionary is made and filled before the update sets the link
        ' keys of DeptName, and tblDept and tblOrder exist before their rows go in. UpdateDT is
        ' left out of the order inserts, so it starts NULL for a1, a2 and a3. StandInProcedure
        ' stores each package procedure's text by name, using :name placeholders and p_Orinigal_
        ' names for the key a row had before its change.
        Return NewDatabase(p_Database,
            "create table zdDDClassInfo (ClassName varchar(50), TableName varchar(50), FieldName varchar(50), SortNo int, FieldType varchar(10), VBType varchar(50)," &
            " IsDBField smallint default 1, FieldLen varchar(10) default '50', IsPrimary smallint, IsIdentity smallint," &
            " TableKey varchar(50), LinkTableName varchar(50), LinkTableKey varchar(50), LinkDes varchar(50), LinkCondition varchar(200))",
            "insert into zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsPrimary, IsIdentity, LinkTableName) values" &
            " ('clsOrder', 'tblOrder', 'DeptName', 4, '" & v_Codes(0) & "', 'System.String', 0, 0, 'tblDept')" &
            String.Format(v_Row, "OrderNo", 2, v_Codes(0), "String", 1) & String.Format(v_Row, "DeptID", 3, v_Codes(0), "String", 0) &
            String.Format(v_Row, "Amount", 5, v_Codes(2), "Decimal", 0) & String.Format(v_Row, "OrderDT", 6, v_Codes(3), "DateTime", 0) &
            String.Format(v_Row, "UpdateDT", 7, v_Codes(3), "DateTime", 0) &
            If(v_IsMssql, ", ('clsOrder', 'tblOrder', 'LineID', 1, '" & v_Codes(1) & "', 'System.Int32', 0, 1, '')", ""),
            "update zdDDClassInfo set TableKey = 'DeptID', LinkTableKey = 'DeptID', LinkDes = 'DeptName' where FieldName = 'DeptName'",
            "create table tblDept (DeptID varchar(10) primary key, DeptName varchar(50))",
            "create table tblOrder (" & If(v_IsMssql, "LineID int IDENTITY(1,1) NOT NULL, ", "") &
            "OrderNo varchar(10) primary key, DeptID varchar(10), Amount decimal(18,2), OrderDT datetime, UpdateDT datetime)",
            "insert into tblDept values ('d1', 'Sales'); insert into tblDept values ('d2', 'Plant')",
            "insert into tblOrder (OrderNo, DeptID, Amount, OrderDT) values ('a1', 'd1', 10, '2024-01-05 09:30:00'), ('a2', 'd1', 20, '2024-01-06 00:00:00'), ('a3', 'd2', 5, '2024-01-05 17:00:00')",
            "create table StandInProcedure (ProcName varchar(100), Body text)",
            "insert into StandInProcedure values ('TBLORDER_PACKAGE.TBLORDER_INSERT', 'insert into tblOrder (OrderNo, DeptID, Amount, OrderDT) values (:pOrderNo, :pDeptID, :pAmount, :pOrderDT)')," &
            " ('TBLORDER_PACKAGE.TBLORDER_UPDATE', 'update tblOrder set OrderNo = :pOrderNo, DeptID = :pDeptID, Amount = :pAmount, OrderDT = :pOrderDT, UpdateDT = :pUpdateDT where OrderNo = :p_Orinigal_OrderNo')," &
            " ('TBLORDER_PACKAGE.TBLORDER_DELETE', 'delete from tblOrder where OrderNo = :p_Orinigal_OrderNo')," &
            " ('ZDSETTING_PACKAGE.ZDSETTING_INSERT', 'insert into zdSetting values (:pSetKey, :pSetValue)')," &
            " ('ZDSETTING_PACKAGE.ZDSETTING_UPDATE', 'update zdSetting set SetValue = :pSetValue where SetKey = :p_Orinigal_SetKey')")
    End Function

    ''' <summary>How a parameter stands in the text of each server: @name, :name or ?.</summary>
    Public Function Place(ByVal p_Database As Database, ByVal p_Name As String) As String
        If p_Database = Database.ORACLE Then Return ":" & p_Name
        ' Access marks parameters by position, so the name is not used.
        If p_Database = Database.ACCESS Then Return "?"
        Return "@" & p_Name
    End Function

    Public Function Para(ByVal p_Database As Database, ByVal p_Name As String, ByVal p_Value As Object, Optional ByVal p_Direction As ParameterDirection = ParameterDirection.Input) As clsPara
        Dim v_Para As New clsPara
        ' Unlike Place, the name carries no marker on Oracle and an @ on every other server; Size
        ' is fixed at 100 for every parameter.
        v_Para.Name = If(p_Database = Database.ORACLE, p_Name, "@" & p_Name)
        v_Para.Value = p_Value
        v_Para.Direction = p_Direction
        v_Para.Size = 100
        Return v_Para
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
                Case "Amount" : v_Table.Columns.Add(v_Column, GetType(Decimal))
                Case "OrderDT", "UpdateDT" : v_Table.Columns.Add(v_Column, GetType(Date))
                Case Else : v_Table.Columns.Add(v_Column, GetType(String))
            End Select
        Next
        Return v_Data
    End Function

    Public Function AllOrders(ByVal p_DAL As iDAL) As DataTable
        Dim v_Data As clsData = NewOrders("OrderNo", "DeptID", "DeptName", "Amount", "OrderDT", "UpdateDT")
        Dim v_Where As New clsWhere
        ' Sorting by OrderNo makes the rows come back as a1, a2, a3, which OrderNos then returns
        ' in that order.
        v_Where.OrderBy = "OrderNo"
        p_DAL.LoadData(v_Where, v_Data)
        Return v_Data.Tables(0)
    End Function

    Public Function OrderNos(ByVal p_Table As DataTable) As String()
        Return p_Table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OrderNo"))).ToArray()
    End Function

    Public Function Scalar(ByVal p_DAL As iDAL, ByVal p_SQL As String) As Object
        Dim v_Data As New DataSet
        p_DAL.ExecSQL(New clsParaPackage(p_SQL), v_Data)
        Return v_Data.Tables(0).Rows(0)(0)
    End Function

End Module

''' <summary>
''' Every iDAL job through Factory.GetDAL on the database stand-in, for each server whose DAL class
''' runs it.
''' </summary>
Public Class DALJobTests

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.MSSQL2005)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub LoadDataFiltersOrdersTopsAndFillsTheLink(ByVal p_Database As Database)
        ' The seeded orders used below are a1 and a2 in department d1 (Sales) and a3 in d2
        ' (Plant). DeptName is read from tblDept through the DeptID link.
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        Dim v_Data As clsData = NewOrders("OrderNo", "DeptName", "Amount")
        Dim v_Where As New clsWhere
        v_Where.AddRow(SQLOperator.Over, "Amount", "6")
        ' AddOr joins the two conditions with or instead of the default and.
        v_Where.AddOr()
        v_Where.AddRow(SQLOperator.Equal, "DeptName", "Plant")
        v_Where.OrderBy = "DeptID, Amount DESC"
        ' After filtering, the d1 rows come first in DeptID order, with the larger amount first
        ' within them. TopNum 2 therefore keeps a2 then a1 and drops the d2 row.
        v_Where.TopNum = 2

        v_DAL.LoadData(v_Where, v_Data)

        Assert.Equal({"a2", "a1"}, OrderNos(v_Data.Tables("tblOrder")))
        ' DeptName is not a column of tblOrder, so this value shows the linked field was filled
        ' through the join.
        Assert.Equal("Sales", v_Data.Tables(0).Rows(0)("DeptName"))
    End Sub

    <Fact>
    Public Sub LoadDataWithDistinctGivesEachValueOnce()
        Dim v_Data As clsData = NewOrders("DeptID")
        Dim v_Where As New clsWhere
        v_Where.UseDistinct = True
        v_Where.OrderBy = "DeptID"

        NewOrdersDatabase(Database.MSSQL).LoadData(v_Where, v_Data)

        Assert.Equal({"d1", "d2"}, v_Data.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DeptID"))))
    End Sub

    <Fact>
    Public Sub LoadDataWithAnAggregateGroupsByTheOtherFields()
        Dim v_DAL As iDAL = NewOrdersDatabase(Database.MSSQL)
        ' This dictionary row adds Dept, a linked field whose LinkDes is DeptName in tblDept. It
        ' checks that an aggregate groups by the link's description column as well as by the key.
        v_DAL.ExecSQLNonQuery(New clsParaPackage("insert into zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsPrimary, IsIdentity, TableKey, LinkTableName, LinkTableKey, LinkDes)" &
            " values ('clsOrder', 'tblOrder', 'Dept', 8, '22', 'System.String', 0, 0, 'DeptID', 'tblDept', 'DeptID', 'DeptName')"))
        Dim v_Data As clsData = NewOrders("DeptID", "Dept", "Amount")
        Dim v_Where As New clsWhere
        ' Amount is summed under its own name. Every other selected field (DeptID and Dept) goes
        ' into the Group By, and the linked one is grouped by tblDept.DeptName.
        v_Where.AddSelectAggregateField(AggregateFunction.SUM, "Amount", "Amount")
        v_Where.OrderBy = "DeptID"

        Dim v_SQL As String = v_DAL.LoadData(v_Where, v_Data)

        Assert.Contains("Group By tblOrder.DeptID, tblDept.DeptName ", v_SQL)
        ' The d1 orders sum to 30 and the single d2 order to 5, in DeptID order.
        Assert.Equal({30D, 5D}, v_Data.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Amount"))))
        Assert.Equal("Plant", v_Data.Tables(0).Rows(1)("Dept"))
    End Sub

    <Theory>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub LoadDataWithATableNameFillsThatTableOfTheSet(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        ' The OrderNo dictionary row is copied as a tblDept.DeptName row of the same class, so
        ' that the class's second table has dictionary information to load from.
        v_DAL.ExecSQLNonQuery(New clsParaPackage("insert into zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsPrimary, IsIdentity, LinkTableName)" &
            " select ClassName, 'tblDept', 'DeptName', 1, FieldType, VBType, 0, 0, LinkTableName from zdDDClassInfo where FieldName = 'OrderNo'"))
        Dim v_Data As clsData = NewOrders("OrderNo")
        v_Data.Tables.Add("tblDept").Columns.Add("DeptName")
        Dim v_Where As New clsWhere
        v_Where.OrderBy = "DeptName"

        ' The table name limits the load to tblDept. tblOrder stays empty even though it belongs
        ' to the same set.
        v_DAL.LoadData(v_Where, v_Data, "tblDept")

        Assert.Equal(0, v_Data.Tables("tblOrder").Rows.Count)
        Assert.Equal({"Plant", "Sales"}, v_Data.Tables("tblDept").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DeptName"))))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub LoadDataSimpleTableLeavesTheLinkedFieldsOut(ByVal p_Database As Database)
        Dim v_Data As clsData = NewOrders("OrderNo", "DeptName")
        ' The Nothing where loads every row. The simple-table form reads tblOrder alone, so the
        ' three orders arrive with DeptName left as DBNull and the SQL has no tblDept join.
        Dim v_SQL As String = NewOrdersDatabase(p_Database).LoadDataSimpleTable(Nothing, v_Data)

        Assert.DoesNotContain("tblDept", v_SQL)
        Assert.Equal(3, v_Data.Tables(0).Rows.Count)
        Assert.True(IsDBNull(v_Data.Tables(0).Rows(0)("DeptName")))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub LoadTableBySelectFieldFillsOnlyTheSelectedFields(ByVal p_Database As Database)
        Dim v_Table As New DataTable
        Dim v_Where As New clsWhere
        ' AddSelectField limits the columns read to OrderNo. The filter on d2 leaves only a3.
        v_Where.AddSelectField("OrderNo")
        v_Where.AddRow(SQLOperator.Equal, "DeptID", "d2")

        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        v_DAL.LoadTableBySelectField(v_Where, v_Table, "clsOrder", "tblOrder")
        ' Clear removes the rows but keeps the column. The second call must refill the same table
        ' without adding a duplicate column or repeating the row.
        v_Table.Clear()

        v_DAL.LoadTableBySelectField(v_Where, v_Table, "clsOrder", "tblOrder")

        Assert.Equal(1, v_Table.Columns.Count)
        Assert.Equal({"a3"}, OrderNos(v_Table))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub GetRowCountPutsTheCountInReturnValue(ByVal p_Database As Database)
        Dim v_Data As clsData = NewOrders("OrderNo")
        Dim v_Where As New clsWhere
        ' The LikeLeft value matches the department name Sales, which has two orders. GetRowCount
        ' puts that count in ReturnValue as the string "2" and does not fill the table.
        v_Where.AddRow(SQLOperator.LikeLeft, "DeptName", "Sal")

        NewOrdersDatabase(p_Database).GetRowCount(v_Where, v_Data)

        Assert.Equal("2", v_Data.ReturnValue)
    End Sub

    <Theory>
    <InlineData(Database.MSSQL, " tblOrder.Amount in (5,10) and tblDept.DeptName = 'Sales' and convert(varchar,cast(tblOrder.OrderDT as datetime),111) = convert(varchar,cast('2024-01-05' as datetime),111)")>
    <InlineData(Database.ORACLE, " tblOrder.Amount in (5,10) and tblDept.DeptName = 'Sales' and to_Char(tblOrder.OrderDT,'yyyy-MM-dd') = '2024-01-05'")>
    <InlineData(Database.ACCESS, " tblOrder.Amount in (5,10) and tblDept.DeptName = CStr('Sales') and format(tblOrder.OrderDT,'yyyy-MM-dd')   = '2024-01-05'")>
    Public Sub GetWhereSQLTakesTableAndTypeFromTheDictionary(ByVal p_Database As Database, ByVal p_Expected As String)
        Dim v_Where As New clsWhere
        v_Where.AddRow(SQLOperator.In, "Amount", "5,10")
        v_Where.AddAndRow(SQLOperator.Equal, "DeptName", "Sales")
        v_Where.AddAndRow(SQLOperator.Equal, "OrderDT", "2024-01-05")

        Assert.Equal(p_Expected, NewOrdersDatabase(p_Database).GetWhereSQL(v_Where, "clsOrder", "tblOrder"))
    End Sub

    <Fact>
    Public Sub AccessRefusesAWhereValueThatIsNotOfTheFieldType()
        Dim v_Where As New clsWhere
        v_Where.AddRow(SQLOperator.Equal, "Amount", "ten")

        ' Access checks the value against the field's dictionary type while the where text is
        ' built, so a non-numeric value for Amount throws before any query runs.
        Dim v_Error As Exception = Assert.ThrowsAny(Of Exception)(Function() NewOrdersDatabase(Database.ACCESS).GetWhereSQL(v_Where, "clsOrder", "tblOrder"))

        Assert.Contains("Invalid numeric value in where condition: ten", v_Error.Message)
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub ADateConditionComparesTheDateOrTheDateAndTime(ByVal p_Database As Database)
        Dim v_Data As clsData = NewOrders("OrderNo")
        Dim v_Where As New clsWhere
        ' A value without a time is compared by day and matches any time on 2024-01-06. A value
        ' with a time matches only that instant. Together the two conditions give a2 and a3.
        v_Where.AddRow(SQLOperator.Equal, "OrderDT", "2024-01-06")
        v_Where.AddOr()
        v_Where.AddRow(SQLOperator.Equal, "OrderDT", "2024-01-05 17:00:00")
        v_Where.OrderBy = "OrderNo"

        NewOrdersDatabase(p_Database).LoadData(v_Where, v_Data)

        Assert.Equal({"a2", "a3"}, OrderNos(v_Data.Tables(0)))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL, 2)>
    <InlineData(Database.ORACLE, 0)>
    <InlineData(Database.ACCESS, 2)>
    Public Sub ATextConditionInAnotherCaseFindsItsRowsWhereTheServerIgnoresCase(ByVal p_Database As Database, ByVal p_Expected As Integer)
        Dim v_Data As clsData = NewOrders("OrderNo")
        Dim v_Where As New clsWhere
        ' The stored name is "Sales". MSSQL and Access find both of its orders, while Oracle
        ' compares case-sensitively and finds none.
        v_Where.AddRow(SQLOperator.Equal, "DeptName", "SALES")

        NewOrdersDatabase(p_Database).LoadData(v_Where, v_Data)

        Assert.Equal(p_Expected, v_Data.Tables(0).Rows.Count)
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub CheckWhereSQLAndCheckSQLGiveEmptyForGoodAndTheMessageForBad(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        Dim v_Good As New clsWhere
        v_Good.AddRow(SQLOperator.Equal, "DeptName", "Sales")
        Dim v_Bad As New clsWhere
        v_Bad.AddRow(SQLOperator.Equal, "NoSuchField", "x")

        ' The bad condition names a field unknown to clsOrder, and CheckWhereSQL returns its fixed
        ' message instead of throwing.
        Assert.Equal("", v_DAL.CheckWhereSQL(NewOrders("OrderNo", "DeptName"), v_Good))
        Assert.Equal("组合条件有错！", v_DAL.CheckWhereSQL(NewOrders("OrderNo"), v_Bad))
        Assert.Equal("", v_DAL.CheckSQL("select * from tblDept"))
        ' A statement that is not a select is returned unchanged as the result. An empty text gets
        ' its own message.
        Assert.Equal("delete from tblDept", v_DAL.CheckSQL("delete from tblDept"))
        Assert.Equal("组合数据为空！", v_DAL.CheckSQL(""))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub InsertDataWritesTheAddedRowsButNotUpdateDT(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        Dim v_Data As clsData = NewOrders("OrderNo", "DeptID", "Amount", "OrderDT", "UpdateDT")
        ' UpdateDT is given a value on purpose. It must still read as DBNull afterward, because
        ' InsertData leaves that column out.
        v_Data.Tables(0).Rows.Add("a4", "d2", 7.5D, #1/2/2024#, #1/1/2020#)

        v_DAL.InsertData(v_Data)

        ' The new row comes fourth. Its DeptName, Plant, is read back through d2's link.
        Dim v_Row As DataRow = AllOrders(v_DAL).Rows(3)
        Assert.Equal({"a4", "Plant", 7.5D, #1/2/2024#}, {v_Row("OrderNo"), v_Row("DeptName"), v_Row("Amount"), v_Row("OrderDT")})
        Assert.True(IsDBNull(v_Row("UpdateDT")))
        ' Only the MSSQL run has a LineID column to read. There the fourth row is expected to get
        ' 4.
        If p_Database = Database.MSSQL Then Assert.Equal(4L, Scalar(v_DAL, "select LineID from tblOrder where OrderNo = 'a4'"))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub UpdateDataWritesTheChangeAndStampsUpdateDT(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        Dim v_Data As clsData = NewOrders("OrderNo", "DeptID", "Amount", "OrderDT", "UpdateDT")
        v_DAL.LoadData(New clsWhere, v_Data)
        ' Only a1 is changed. The other rows stay Unchanged, so UpdateData writes and stamps just
        ' that one.
        v_Data.Tables(0).Select("OrderNo='a1'")(0)("Amount") = 11D

        v_DAL.UpdateData(v_Data)

        Dim v_Rows As DataRowCollection = AllOrders(v_DAL).Rows
        Assert.Equal(11D, v_Rows(0)("Amount"))
        ' UpdateDT is set to the current time during the update, not taken from the row, so it is
        ' checked against a one-minute window around now.
        Assert.InRange(CDate(v_Rows(0)("UpdateDT")), Now.AddMinutes(-1), Now.AddMinutes(1))
        Assert.True(IsDBNull(v_Rows(1)("UpdateDT")))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub DeleteDataDeletesTheDeletedRows(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        Dim v_Data As clsData = NewOrders("OrderNo")
        v_DAL.LoadData(New clsWhere, v_Data)
        v_Data.Tables(0).Select("OrderNo='a2'")(0).Delete()
        v_Data.Tables(0).Rows.Add("a4")

        ' InsertData sends only the added rows and DeleteData only the deleted ones.
        v_DAL.InsertData(v_Data)
        ' a5 is added after the insert has gone through. Its absence from the result shows
        ' DeleteData skips rows in the Added state.
        v_Data.Tables(0).Rows.Add("a5")
        v_DAL.DeleteData(v_Data)

        Assert.Equal({"a1", "a3", "a4"}, OrderNos(AllOrders(v_DAL)))
    End Sub

    ''' <summary>
    ''' On Oracle the package procedures get the flag p_Use_TimeStamp and the timestamp as loaded.
    ''' </summary>
    <Fact>
    Public Sub OracleUpdateAndDeleteWithTheTimestampRefuseOnlyAStaleCopy()
        Dim v_DAL As iDAL = NewOrdersDatabase(Database.ORACLE)
        ' The script adds an int Stamp column set to 1 for every row and gives it a dictionary
        ' row. It then rewrites the stored update and delete bodies: they match the row only when
        ' p_Use_TimeStamp is 0 or Stamp equals the value loaded, and an update adds 1 to Stamp.
        v_DAL.ExecSQLNonQuery(New clsParaPackage("alter table tblOrder add Stamp int; update tblOrder set Stamp = 1;" &
            " insert into zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsPrimary, IsIdentity) values ('clsOrder', 'tblOrder', 'Stamp', 8, '18', 'System.DateTime', 0, 0);" &
            " update StandInProcedure set Body = 'update tblOrder set Amount = :pAmount, Stamp = Stamp + 1 where OrderNo = :p_Orinigal_OrderNo and (:p_Use_TimeStamp = 0 or Stamp = :pStamp)' where ProcName like '%UPDATE';" &
            " update StandInProcedure set Body = 'delete from tblOrder where OrderNo = :p_Orinigal_OrderNo and (:p_Use_TimeStamp = 0 or Stamp = :pStamp)' where ProcName like '%DELETE'"))
        Dim v_Stale As clsData = NewOrders("OrderNo", "DeptID", "Amount", "OrderDT", "UpdateDT", "Stamp")
        v_DAL.LoadData(New clsWhere, v_Stale)
        Dim v_Fresh As clsData = NewOrders("OrderNo", "DeptID", "Amount", "OrderDT", "UpdateDT", "Stamp")
        v_DAL.LoadData(New clsWhere, v_Fresh)

        v_Fresh.Tables(0).Rows(0)("Amount") = 11D
        ' This update raises the row's Stamp from 1 to 2. The stale copy still holds 1, so its
        ' update and delete below match no row.
        v_DAL.UpdateData(v_Fresh, True)
        v_Stale.Tables(0).Rows(0)("Amount") = 12D
        Assert.Contains("Concurrency violation", Assert.ThrowsAny(Of Exception)(Function() v_DAL.UpdateData(v_Stale, True)).Message)
        ' RejectChanges turns the failed edit back into an unchanged row. The Delete then sends
        ' the row with its original, stale Stamp.
        v_Stale.Tables(0).RejectChanges()
        v_Stale.Tables(0).Rows(0).Delete()
        Assert.Contains("Concurrency violation", Assert.ThrowsAny(Of Exception)(Function() v_DAL.DeleteData(v_Stale, True)).Message)

        ' The fresh copy's 11 survives both refused writes.
        Assert.Equal(11D, AllOrders(v_DAL).Rows(0)("Amount"))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub DeleteDataBySQLDeletesByAConditionOnTheJoinedTable(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        Dim v_Where As New clsWhere
        v_Where.AddRow(SQLOperator.Equal, "DeptName", "Sales")

        ' The condition is on tblDept.DeptName, yet only tblOrder rows are deleted. a1 and a2 go,
        ' and both department rows remain.
        v_DAL.DeleteDataBySQL(NewOrders("OrderNo"), v_Where)

        Assert.Equal({"a3"}, OrderNos(AllOrders(v_DAL)))
        Assert.Equal(2L, Scalar(v_DAL, "select count(*) from tblDept"))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub ExecSQLFillsTheMappedTablesWithParameters(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        ' Each statement carries its own placeholder, so the DeptID parameter is listed twice,
        ' once per placeholder. Mapping names the result tables in order: the first becomes Orders
        ' and the second becomes Dept.
        Dim v_Para As New clsParaPackage("select OrderNo from tblOrder where DeptID = " & Place(p_Database, "DeptID") & " order by OrderNo;" &
                                         " select DeptName from tblDept where DeptID = " & Place(p_Database, "DeptID"))
        v_Para.ParaList = {Para(p_Database, "DeptID", "d1"), Para(p_Database, "DeptID", "d1")}
        v_Para.Mapping.Add("Orders")
        v_Para.Mapping.Add("Dept")
        Dim v_Data As New DataSet

        v_DAL.ExecSQL(v_Para, v_Data)

        Assert.Equal({"a1", "a2"}, OrderNos(v_Data.Tables("Orders")))
        Assert.Equal("Sales", v_Data.Tables("Dept").Rows(0)("DeptName"))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub ExecSQLNonQueryRunsWithParameters(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        ' The Oracle DAL takes the @name form too, and writes it as :name.
        Dim v_Form As Database = If(p_Database = Database.ORACLE, Database.MSSQL, p_Database)
        Dim v_Para As New clsParaPackage("update tblDept set DeptName = " & Place(v_Form, "Name") & " where DeptID = " & Place(v_Form, "ID"))
        v_Para.ParaList = {Para(v_Form, "Name", "Shop"), Para(v_Form, "ID", "d2")}

        v_DAL.ExecSQLNonQuery(v_Para)

        Assert.Equal("Shop", Scalar(v_DAL, "select DeptName from tblDept where DeptID = 'd2'"))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub ExecProcedureReadsTheOutputBackAndMapsTheResultSet(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        Dim v_Total As clsPara = Para(p_Database, "Total", "21", ParameterDirection.InputOutput)
        Dim v_Insert As New clsParaPackage("insert into StandInProcedure values (" & Place(p_Database, "ProcName") & ", " & Place(p_Database, "Body") & ")")
        ' On Oracle the body is stored under the package-prefixed name. The call below gives only
        ' PR_DEPTS, in another case, and is still expected to find it.
        v_Insert.ParaList = {Para(p_Database, "ProcName", If(p_Database = Database.ORACLE, Factory.OraclePackageName & ".", "") & "pr_Depts"),
            Para(p_Database, "Body", "select DeptName from tblDept where DeptID <> " & Place(p_Database, "Skip") & " order by DeptID; select " & Place(p_Database, "Total") & " * 2 as [" & v_Total.Name & "]")}
        v_DAL.ExecSQLNonQuery(v_Insert)
        Dim v_Proc As New clsProcedure
        v_Proc.ProcName = "PR_DEPTS"
        v_Proc.ProcParas = {Para(p_Database, "Skip", "d2"), v_Total}
        v_Proc.Mapping.Add("Depts")
        Dim v_Data As New DataSet

        v_DAL.ExecProcedure(v_Proc, v_Data)

        Assert.Equal("42", CStr(v_Total.Value))
        ' Only the first result set becomes a table, named Depts. The output row is not added to
        ' the data set.
        Assert.Equal(1, v_Data.Tables.Count)
        ' Skipping d2 leaves Sales as the first department.
        Assert.Equal("Sales", v_Data.Tables("Depts").Rows(0)(0))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub RollbackTransUndoesAndCommitTransKeeps(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        Dim v_Data As clsData = NewOrders("OrderNo", "DeptID", "Amount", "OrderDT")
        v_Data.Tables(0).Rows.Add("a9", "d1", 1D, #1/1/2024#)
        v_DAL.BeginTrans()
        v_DAL.InsertData(v_Data)
        ' The inserted row is visible through the same DAL before the rollback. After the rollback
        ' the count goes back to 3.
        Assert.Equal(4, AllOrders(v_DAL).Rows.Count)
        v_DAL.RollbackTrans()
        Assert.Equal(3, AllOrders(v_DAL).Rows.Count)

        v_DAL.BeginTrans()
        v_DAL.ExecSQLNonQuery(New clsParaPackage("delete from tblOrder where OrderNo = 'a1'"))
        v_DAL.CommitTrans()
        ' After the commit the deleted order stays gone, leaving 2 rows.
        Assert.Equal(2, AllOrders(v_DAL).Rows.Count)
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub GetDBTimeGivesTheServerTime(ByVal p_Database As Database)
        ' The server time is checked only against a one-minute window around the local clock.
        Assert.InRange(NewOrdersDatabase(p_Database).GetDBTime(), Now.AddMinutes(-1), Now.AddMinutes(1))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub TestConnectionGivesEmptyForGoodAndTheMessageForBad(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        Assert.Equal("", v_DAL.TestConnection(Factory.ConnectionStr))
        ' A data source in a folder that does not exist makes TestConnection return a non-empty
        ' message instead of throwing.
        Assert.NotEqual("", v_DAL.TestConnection("Data Source=/no/such/folder/x.db"))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL, 7)>
    <InlineData(Database.ORACLE, 6)>
    <InlineData(Database.ACCESS, 6)>
    Public Sub LoadDDClassInfoDataFeedsMakeTableAndMakeDataSet(ByVal p_Database As Database, ByVal p_Fields As Integer)
        ' The returned DAL is not used. The Factory.GetDAL call below is expected to reach the
        ' same seeded database.
        NewOrdersDatabase(p_Database)
        Assert.Equal(p_Fields, Factory.GetDAL().LoadDDClassInfoData().MainTableRowCount)

        ' MakeDataSet builds one column per dictionary row of the class, so the column count
        ' equals the dictionary row count checked above.
        Dim v_Data As clsData = clsMake.MakeDataSet("clsOrder")

        Dim v_Table As DataTable = v_Data.Tables("tblOrder")
        Assert.Equal("clsOrder", v_Data.ClassName)
        Assert.Equal(p_Fields, v_Table.Columns.Count)
        Assert.Equal({GetType(String), GetType(Decimal), GetType(Date)}, {v_Table.Columns("DeptName").DataType, v_Table.Columns("Amount").DataType, v_Table.Columns("OrderDT").DataType})
        Assert.Equal(GetType(Decimal), clsMake.MakeTable("clsOrder", "tblOrder").Columns("Amount").DataType)
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub ASystemTableIsWrittenAndReadWithoutDictionaryRows(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        ' zdSetting has no zdDDClassInfo rows, and the clsData below has no ClassName. The DAL is
        ' expected to insert, update and load it anyway.
        v_DAL.ExecSQLNonQuery(New clsParaPackage("create table zdSetting (SetKey varchar(20) primary key, SetValue varchar(50))"))
        Dim v_Data As New clsData
        Dim v_Table As DataTable = v_Data.Tables.Add("zdSetting")
        v_Table.Columns.Add("SetKey")
        v_Table.Columns.Add("SetValue")
        v_Table.PrimaryKey = {v_Table.Columns(0)}
        v_Table.Rows.Add("theme", "dark")
        v_DAL.InsertData(v_Data)
        ' After InsertData, this change is expected to go out as an update of the same SetKey row.
        v_Table.Rows(0)("SetValue") = "light"
        v_DAL.UpdateData(v_Data)

        Dim v_Read As New clsData
        v_Read.Tables.Add("zdSetting").Columns.Add("SetValue")
        ' Only SetValue is asked for, and the Nothing where reads every row.
        v_DAL.LoadData(Nothing, v_Read)

        Assert.Equal("light", v_Read.Tables(0).Rows(0)("SetValue"))
    End Sub

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.ORACLE)>
    <InlineData(Database.ACCESS)>
    Public Sub TheDALRefusesWhatItChecks(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewOrdersDatabase(p_Database)
        Dim v_Unknown As New clsData
        v_Unknown.ClassName = "clsNone"
        v_Unknown.Tables.Add("tblOrder").Columns.Add("OrderNo")
        Dim v_Loaded As clsData = NewOrders("OrderNo")
        ' Right after loading, every row is Unchanged, so UpdateData and DeleteData below find
        ' nothing to write and throw.
        v_DAL.LoadData(Nothing, v_Loaded)
        Dim v_Proc As New clsProcedure
        v_Proc.ProcName = "pr_Any"
        v_Proc.ProcParas = {}
        v_Proc.Mapping.Add("Any")

        Assert.Contains("[类clsNone的表tblOrder]在zdDDClassInfo里找不到信息", Assert.ThrowsAny(Of Exception)(Function() v_DAL.LoadData(Nothing, v_Unknown)).Message)
        Assert.Contains("更新数据出错：找不到添加、更新、删除行", Assert.ThrowsAny(Of Exception)(Function() v_DAL.UpdateData(v_Loaded)).Message)
        Assert.Contains("删除数据出错：找不到删除行", Assert.ThrowsAny(Of Exception)(Function() v_DAL.DeleteData(v_Loaded)).Message)
        ' A Mapping entry with Nothing as the receiving data set is refused before the procedure
        ' runs.
        Assert.Contains("指定了Mapping,则接收实体就必须实例化", Assert.ThrowsAny(Of Exception)(Function() v_DAL.ExecProcedure(v_Proc, Nothing)).Message)
        ' The connection string is cleared last, so the checks above still run on the seeded
        ' database.
        Factory.ConnectionStr = ""
        Assert.Contains("无法连接数据库：连接字符串为空！", Assert.ThrowsAny(Of Exception)(Function() Factory.GetDAL().ExecSQLNonQuery(New clsParaPackage("select 1"))).Message)
    End Sub

    <Theory>
    <InlineData("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=a.mdb", Database.ACCESS)>
    <InlineData("Data Source=orcl;User Id=a", Database.ORACLE)>
    <InlineData("Server=s;Database=d", Database.MSSQL2005)>
    Public Sub GetDatabaseTellsTheServerFromTheConnectionString(ByVal p_ConnectionStr As String, ByVal p_Database As Database)
        ' Each of the three connection string forms is expected to map to its own server.
        Assert.Equal(p_Database, Factory.GetDatabase(p_ConnectionStr))
    End Sub

End Class

Public Class MssqlDALTests

    <Theory>
    <InlineData(Database.MSSQL)>
    <InlineData(Database.MSSQL2005)>
    Public Sub LoadDataFiltersOrdersTopsAndFillsTheLink(ByVal p_Database As Database)
        Dim v_DAL As iDAL = NewMssql(p_Database)
        Dim v_Data As clsData = NewOrders("OrderNo", "DeptName", "Amount")
        Dim v_Where As New clsWhere
        v_Where.AddRow(SQLOperator.Over, "Amount", "6")
        v_Where.AddOr()
        v_Where.AddRow(SQLOperator.Equal, "DeptName", "Plant")
        v_Where.OrderBy = "Amount DESC"
        v_Where.TopNum = 2

        v_DAL.LoadData(v_Where, v_Data)

        Dim v_Rows As DataRowCollection = v_Data.Tables("tblOrder").Rows
        Assert.Equal(2, v_Rows.Count)
        Assert.Equal("A2", v_Rows(0)("OrderNo"))
        Assert.Equal("A1", v_Rows(1)("OrderNo"))
        Assert.Equal("Sales", v_Rows(0)("DeptName"))
    End Sub

    <Fact>
    Public Sub LoadDataWithDistinctGivesEachValueOnce()
        Dim v_Data As clsData = NewOrders("DeptID")
        Dim v_Where As New clsWhere
        v_Where.UseDistinct = True
        v_Where.OrderBy = "DeptID"

        NewMssql().LoadData(v_Where, v_Data)

        Assert.Equal({"D1", "D2"}, v_Data.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DeptID"))))
    End Sub

    <Fact>
    Public Sub LoadDataWithAnAggregateGroupsByTheOtherFields()
        Dim v_Data As clsData = NewOrders("DeptID", "Amount")
        Dim v_Where As New clsWhere
        v_Where.AddSelectAggregateField(AggregateFunction.SUM, "Amount", "Amount")
        v_Where.OrderBy = "DeptID"

        Dim v_SQL As String = NewMssql().LoadData(v_Where, v_Data)

        Assert.Contains("Group By tblOrder.DeptID", v_SQL)
        Assert.Equal({30D, 5D}, v_Data.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Amount"))))
    End Sub

    <Fact>
    Public Sub LoadDataSimpleTableLeavesTheLinkedFieldsOut()
        Dim v_Data As clsData = NewOrders("OrderNo", "DeptName")
        Dim v_SQL As String = NewMssql().LoadDataSimpleTable(Nothing, v_Data)

        Assert.DoesNotContain("tblDept", v_SQL)
        Assert.Equal(3, v_Data.Tables(0).Rows.Count)
        Assert.True(IsDBNull(v_Data.Tables(0).Rows(0)("DeptName")))
    End Sub

    <Fact>
    Public Sub LoadTableBySelectFieldFillsOnlyTheSelectedFields()
        Dim v_Table As New DataTable
        Dim v_Where As New clsWhere
        v_Where.AddSelectField("OrderNo")
        v_Where.AddRow(SQLOperator.Equal, "DeptID", "D2")

        NewMssql().LoadTableBySelectField(v_Where, v_Table, "clsOrder", "tblOrder")

        Assert.Equal(1, v_Table.Columns.Count)
        Assert.Equal("A3", v_Table.Rows(0)("OrderNo"))
    End Sub

    <Fact>
    Public Sub GetRowCountPutsTheCountInReturnValue()
        Dim v_Data As clsData = NewOrders("OrderNo")
        Dim v_Where As New clsWhere
        v_Where.AddRow(SQLOperator.LikeLeft, "DeptName", "Sal")

        NewMssql().GetRowCount(v_Where, v_Data)

        Assert.Equal("2", v_Data.ReturnValue)
    End Sub

    <Fact>
    Public Sub GetWhereSQLTakesTableAndTypeFromTheDictionary()
        Dim v_Where As New clsWhere
        v_Where.AddRow(SQLOperator.In, "Amount", "5,10")
        v_Where.AddAndRow(SQLOperator.Equal, "DeptName", "Sales")
        v_Where.AddAndRow(SQLOperator.Equal, "OrderDT", "2024-01-05")

        Dim v_SQL As String = NewMssql().GetWhereSQL(v_Where, "clsOrder", "tblOrder")

        Assert.Equal(" tblOrder.Amount in (5,10) and tblDept.DeptName = 'Sales' and convert(varchar,cast(tblOrder.OrderDT as datetime),111) = convert(varchar,cast('2024-01-05' as datetime),111)", v_SQL)
    End Sub

    <Fact>
    Public Sub ADateConditionComparesTheDatePart()
        Dim v_Data As clsData = NewOrders("OrderNo")
        Dim v_Where As New clsWhere
        v_Where.AddRow(SQLOperator.Equal, "OrderDT", "2024-01-05")
        v_Where.OrderBy = "OrderNo"

        NewMssql().LoadData(v_Where, v_Data)

        Assert.Equal({"A1", "A3"}, v_Data.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OrderNo"))))
    End Sub

    <Fact>
    Public Sub CheckWhereSQLAndCheckSQLGiveEmptyForGoodAndTheMessageForBad()
        Dim v_DAL As iDAL = NewMssql()
        Dim v_Good As New clsWhere
        v_Good.AddRow(SQLOperator.Equal, "DeptName", "Sales")
        Dim v_Bad As New clsWhere
        v_Bad.AddRow(SQLOperator.Equal, "NoSuchField", "x")

        Assert.Equal("", v_DAL.CheckWhereSQL(NewOrders("OrderNo", "DeptName"), v_Good))
        Assert.Equal("组合条件有错！", v_DAL.CheckWhereSQL(NewOrders("OrderNo"), v_Bad))
        Assert.Equal("", v_DAL.CheckSQL("select * from tblDept"))
        Assert.Equal("delete from tblDept", v_DAL.CheckSQL("delete from tblDept"))
        Assert.Equal("组合数据为空！", v_DAL.CheckSQL(""))
    End Sub

    <Fact>
    Public Sub InsertDataNumbersTheIdentityAndLeavesUpdateDTOut()
        Dim v_DAL As iDAL = NewMssql()
        Dim v_Data As clsData = NewOrders("OrderNo", "DeptID", "Amount", "UpdateDT")
        v_Data.Tables(0).Rows.Add("A4", "D2", 7.5D, #1/1/2020#)

        v_DAL.InsertData(v_Data)

        Dim v_Row As DataRow = AllOrders(v_DAL).Rows(3)
        Assert.Equal({4, "A4", "Plant", 7.5D}, {v_Row("LineID"), v_Row("OrderNo"), v_Row("DeptName"), v_Row("Amount")})
        Assert.True(IsDBNull(v_Row("UpdateDT")))
    End Sub

    <Fact>
    Public Sub UpdateDataWritesTheChangeAndStampsUpdateDT()
        Dim v_DAL As iDAL = NewMssql()
        Dim v_Data As clsData = NewOrders("OrderNo", "Amount", "UpdateDT")
        v_DAL.LoadData(New clsWhere, v_Data)
        v_Data.Tables(0).Select("OrderNo='A1'")(0)("Amount") = 11D

        v_DAL.UpdateData(v_Data)

        Dim v_Row As DataRow = AllOrders(v_DAL).Rows(0)
        Assert.Equal(11D, v_Row("Amount"))
        Assert.InRange(CDate(v_Row("UpdateDT")), Now.AddMinutes(-1), Now.AddMinutes(1))
        Assert.True(IsDBNull(AllOrders(v_DAL).Rows(1)("UpdateDT")))
    End Sub

    <Fact>
    Public Sub DeleteDataDeletesTheDeletedRows()
        Dim v_DAL As iDAL = NewMssql()
        Dim v_Data As clsData = NewOrders("OrderNo")
        v_DAL.LoadData(New clsWhere, v_Data)
        v_Data.Tables(0).Select("OrderNo='A2'")(0).Delete()

        v_DAL.DeleteData(v_Data)

        Assert.Equal({"A1", "A3"}, AllOrders(v_DAL).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OrderNo"))))
    End Sub

    <Fact>
    Public Sub DeleteDataBySQLDeletesByAConditionOnTheJoinedTable()
        Dim v_DAL As iDAL = NewMssql()
        Dim v_Where As New clsWhere
        v_Where.AddRow(SQLOperator.Equal, "DeptName", "Sales")

        v_DAL.DeleteDataBySQL(NewOrders("OrderNo"), v_Where)

        Assert.Equal({"A3"}, AllOrders(v_DAL).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OrderNo"))))
        Assert.Equal(2L, Scalar(v_DAL, "select count(*) from tblDept"))
    End Sub

    <Fact>
    Public Sub ExecSQLFillsTheMappedTablesWithParameters()
        Dim v_DAL As iDAL = NewMssql()
        Dim v_Para As New clsParaPackage("select OrderNo from tblOrder where DeptID = @DeptID order by OrderNo; select DeptName from tblDept where DeptID = @DeptID")
        v_Para.ParaList = {Para("@DeptID", "D1")}
        v_Para.Mapping.Add("Orders")
        v_Para.Mapping.Add("Dept")
        Dim v_Data As New DataSet

        v_DAL.ExecSQL(v_Para, v_Data)

        Assert.Equal(2, v_Data.Tables("Orders").Rows.Count)
        Assert.Equal("Sales", v_Data.Tables("Dept").Rows(0)("DeptName"))
    End Sub

    <Fact>
    Public Sub ExecSQLNonQueryRunsWithParameters()
        Dim v_DAL As iDAL = NewMssql()
        Dim v_Para As New clsParaPackage("update tblDept set DeptName = @Name where DeptID = @ID")
        v_Para.ParaList = {Para("@Name", "Shop"), Para("@ID", "D2")}

        v_DAL.ExecSQLNonQuery(v_Para)

        Assert.Equal("Shop", Scalar(v_DAL, "select DeptName from tblDept where DeptID = 'D2'"))
    End Sub

    <Fact>
    Public Sub ExecProcedureReadsTheOutputBackAndMapsTheResultSet()
        Dim v_DAL As iDAL = NewMssql()
        Dim v_Insert As New clsParaPackage("create table StandInProcedure (ProcName varchar(100), Body text); insert into StandInProcedure values ('pr_Depts', @Body)")
        v_Insert.ParaList = {Para("@Body", "select DeptName from tblDept where DeptID <> @Skip order by DeptID; select @Total * 2 as [@Total]")}
        v_DAL.ExecSQLNonQuery(v_Insert)
        Dim v_Proc As New clsProcedure
        v_Proc.ProcName = "PR_DEPTS"
        v_Proc.ProcParas = {Para("@Skip", "D2"), Para("@Total", "21", ParameterDirection.InputOutput)}
        v_Proc.Mapping.Add("Depts")
        Dim v_Data As New DataSet

        v_DAL.ExecProcedure(v_Proc, v_Data)

        Assert.Equal("42", v_Proc.ProcParas(1).Value)
        Assert.Equal(1, v_Data.Tables("Depts").Rows.Count)
        Assert.Equal(1, v_Data.Tables.Count)
    End Sub

    <Fact>
    Public Sub RollbackTransUndoesAndCommitTransKeeps()
        Dim v_DAL As iDAL = NewMssql()
        Dim v_Data As clsData = NewOrders("OrderNo", "DeptID")
        v_Data.Tables(0).Rows.Add("A9", "D1")
        v_DAL.BeginTrans()
        v_DAL.InsertData(v_Data)
        Assert.Equal(4, AllOrders(v_DAL).Rows.Count)
        v_DAL.RollbackTrans()
        Assert.Equal(3, AllOrders(v_DAL).Rows.Count)

        v_DAL.BeginTrans()
        v_DAL.ExecSQLNonQuery(New clsParaPackage("delete from tblOrder where OrderNo = 'A1'"))
        v_DAL.CommitTrans()
        Assert.Equal(2, AllOrders(v_DAL).Rows.Count)
    End Sub

    <Fact>
    Public Sub GetDBTimeGivesTheServerTime()
        Assert.InRange(NewMssql().GetDBTime(), Now.AddMinutes(-1), Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub TestConnectionGivesEmptyForGoodAndTheMessageForBad()
        Dim v_DAL As iDAL = NewMssql()
        Assert.Equal("", v_DAL.TestConnection(Factory.ConnectionStr))
        Assert.NotEqual("", v_DAL.TestConnection("Data Source=/no/such/folder/x.db"))
    End Sub

    <Fact>
    Public Sub LoadDDClassInfoDataFeedsMakeTableAndMakeDataSet()
        NewMssql()
        Assert.Equal(7, Factory.GetDAL().LoadDDClassInfoData().MainTableRowCount)

        Dim v_Data As clsData = clsMake.MakeDataSet("clsOrder")

        Dim v_Table As DataTable = v_Data.Tables("tblOrder")
        Assert.Equal("clsOrder", v_Data.ClassName)
        Assert.Equal({GetType(Integer), GetType(String), GetType(String), GetType(Decimal), GetType(Date), GetType(Date), GetType(String)},
                     v_Table.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
        Assert.Equal(GetType(Decimal), clsMake.MakeTable("clsOrder", "tblOrder").Columns("Amount").DataType)
    End Sub

    <Fact>
    Public Sub ASystemTableIsWrittenAndReadWithoutDictionaryRows()
        Dim v_DAL As iDAL = NewMssql()
        v_DAL.ExecSQLNonQuery(New clsParaPackage("create table zdSetting (SetKey varchar(20) primary key, SetValue varchar(50))"))
        Dim v_Data As New clsData
        Dim v_Table As DataTable = v_Data.Tables.Add("zdSetting")
        v_Table.Columns.Add("SetKey")
        v_Table.Columns.Add("SetValue")
        v_Table.PrimaryKey = {v_Table.Columns(0)}
        v_Table.Rows.Add("Theme", "Dark")
        v_DAL.InsertData(v_Data)
        v_Table.Rows(0)("SetValue") = "Light"
        v_DAL.UpdateData(v_Data)

        Dim v_Read As New clsData
        v_Read.Tables.Add("zdSetting").Columns.Add("SetValue")
        v_DAL.LoadData(Nothing, v_Read)

        Assert.Equal("Light", v_Read.Tables(0).Rows(0)("SetValue"))
    End Sub

    <Fact>
    Public Sub TheDALRefusesWhatItChecks()
        Dim v_DAL As iDAL = NewMssql()
        Dim v_Unknown As New clsData
        v_Unknown.ClassName = "clsNone"
        v_Unknown.Tables.Add("tblOrder").Columns.Add("OrderNo")
        Dim v_Loaded As clsData = NewOrders("OrderNo")
        v_DAL.LoadData(Nothing, v_Loaded)
        Dim v_Proc As New clsProcedure
        v_Proc.ProcName = "pr_Any"
        v_Proc.ProcParas = {}
        v_Proc.Mapping.Add("Any")

        Assert.Contains("[类clsNone的表tblOrder]在zdDDClassInfo里找不到信息", Assert.ThrowsAny(Of Exception)(Function() v_DAL.LoadData(Nothing, v_Unknown)).Message)
        Assert.Contains("更新数据出错：找不到添加、更新、删除行", Assert.ThrowsAny(Of Exception)(Function() v_DAL.UpdateData(v_Loaded)).Message)
        Assert.Contains("删除数据出错：找不到删除行", Assert.ThrowsAny(Of Exception)(Function() v_DAL.DeleteData(v_Loaded)).Message)
        Assert.Contains("运行存储过程出错：指定了Mapping,则接收实体就必须实例化", Assert.ThrowsAny(Of Exception)(Function() v_DAL.ExecProcedure(v_Proc, Nothing)).Message)
        Factory.ConnectionStr = ""
        Assert.Contains("无法连接数据库：连接字符串为空！", Assert.ThrowsAny(Of Exception)(Function() Factory.GetDAL().ExecSQLNonQuery(New clsParaPackage("select 1"))).Message)
    End Sub

End Class

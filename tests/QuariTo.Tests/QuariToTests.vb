<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The QuariTo entity classes and procedure wrappers through the DAL, on a database made from the
''' shipped QuariTo.sql.
''' </summary>
Public Class QuariToTests

    Private ReadOnly v_DAL As iDAL

    Public Sub New()
        ' The Factory settings are shared by every DAL the tests create, so a test running beside
        ' another could overwrite its database choice or connection string. Each test gets its own
        ' temporary database file, and that file is built from the QuariTo.sql script found next
        ' to the test assembly.
        Factory.Database = Database.MSSQL
        Factory.ConnectionStr = "Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
        v_DAL = Factory.GetDAL()
        ' The whole script goes through in one ExecSQLNonQuery call, so every QuariTo table and
        ' dictionary row exists before any test body runs.
        v_DAL.ExecSQLNonQuery(New clsParaPackage(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QuariTo.sql"))))
    End Sub

    ''' <summary>
    ''' Saves one row with a value in every stored column, loads it back into a new instance and
    ''' compares; the linked, identity, timestamp and date-stamp columns are not written by InsertData.
    ''' </summary>
    <Theory>
    <InlineData(GetType(QuariTo.clsUserInfoData))>
    <InlineData(GetType(QuariTo.clsLoginLogData))>
    <InlineData(GetType(QuariTo.clsMaterialData))>
    <InlineData(GetType(QuariTo.clsWiringBoardData))>
    <InlineData(GetType(QuariTo.clsWiringBoardMaterialData))>
    <InlineData(GetType(QuariTo.clsWiringBoardMatchResultData))>
    <InlineData(GetType(QuariTo.clsUserMenuData))>
    <InlineData(GetType(QuariTo.clsINIData))>
    Public Sub EachEntityClassIsSavedAndLoaded(ByVal p_Class As Type)
        ' Both the saved and the loaded instance are made with the same single Boolean argument,
        ' so they carry the same tables and columns and the values can be compared column by
        ' column.
        Dim v_Saved As clsData = CType(Activator.CreateInstance(p_Class, New Object() {True}), clsData)
        Dim v_Info As DataTable = v_DAL.LoadDDClassInfoData().MainTable
        Dim v_Stored As New List(Of String)
        ' The dictionary rows pick only this class's own columns that InsertData writes. Linked
        ' columns, identity columns, FieldType '19' and the CreateDT/UpdateDT stamps are left out,
        ' because a value put in them would not survive the round trip.
        For Each v_Field As DataRow In v_Info.Select("ClassName='" & v_Saved.ClassName & "' and LinkTableName='' and IsIdentity=0 and FieldType<>'19'" &
                                                    " and FieldName not in ('CreateDT', 'UpdateDT')")
            v_Stored.Add(CStr(v_Field("FieldName")))
        Next
        Dim v_Table As DataTable = v_Saved.Tables(0)
        Dim v_Row As DataRow = v_Table.NewRow()
        For Each v_Name As String In v_Stored
            ' Each value is chosen by column type. An Integer gets 3, and a Date gets a fixed
            ' instant with seconds so that the time part is checked too. Anything else gets its
            ' own column name plus "1", such as "UserID1", so that two columns swapped on the way
            ' would not compare equal.
            Select Case v_Table.Columns(v_Name).DataType
                Case GetType(Integer) : v_Row(v_Name) = 3
                Case GetType(Date) : v_Row(v_Name) = #3/4/2024 5:06:07 AM#
                Case Else : v_Row(v_Name) = v_Name & "1"
            End Select
        Next
        v_Table.Rows.Add(v_Row)

        v_DAL.InsertData(v_Saved)
        Dim v_Loaded As clsData = CType(Activator.CreateInstance(p_Class, New Object() {True}), clsData)
        ' An empty clsWhere loads every row. The database is new for this test, so the single row
        ' just inserted must be the only one.
        v_DAL.LoadData(New clsWhere, v_Loaded)

        Assert.Equal(1, v_Loaded.Tables(0).Rows.Count)
        ' This check stops the comparison loop below from passing with nothing compared when the
        ' dictionary filter matches no field.
        Assert.NotEmpty(v_Stored)
        For Each v_Name As String In v_Stored
            ' The row that was sent is compared with the row read back, field by field.
            Assert.Equal(v_Row(v_Name), v_Loaded.Tables(0).Rows(0)(v_Name))
        Next
    End Sub

    <Fact>
    Public Sub MatchResultsLoadWithTheNamesJoined()
        Dim v_Board As New QuariTo.clsWiringBoardData
        ' Rows.Add takes its values by position, so they must follow the column order of the table
        ' as the class builds it.
        v_Board.Tables(0).Rows.Add("WB1", "No1", "Dash board", "C7")
        v_DAL.InsertData(v_Board)
        Dim v_Material As New QuariTo.clsMaterialData
        v_Material.Tables(0).Rows.Add("M1", "WB1", "MN1", "Connector")
        v_DAL.InsertData(v_Material)
        Dim v_User As New QuariTo.clsUserInfoData
        ' The password column of this row is later matched by Operator through the user ID "U1".
        v_User.UserInfoTable.Rows.Add("", "U1", "pw", 0, 0, "Li Lei")
        v_DAL.InsertData(v_User)
        Dim v_Results As New QuariTo.clsWiringBoardMatchResultData
        ' Only the link keys are set. The board name, car mode, material name and user name have
        ' to come from the joins when the row is loaded.
        Dim v_Row As DataRow = v_Results.Tables(0).NewRow()
        v_Row("WiringBoardID") = "WB1"
        v_Row("MaterialID") = "M1"
        v_Row("Operator") = "U1"
        v_Results.Tables(0).Rows.Add(v_Row)
        v_DAL.InsertData(v_Results)

        Dim v_Where As New clsWhere
        ' UserName belongs to the joined user table, not to tblWiringBoardMatchResult, so this
        ' filter checks that where conditions can reach a linked column.
        v_Where.AddRow(SQLOperator.Equal, "UserName", "Li Lei")
        v_Results = New QuariTo.clsWiringBoardMatchResultData
        v_DAL.LoadData(v_Where, v_Results)

        v_Row = v_Results.Tables(0).Rows(0)
        ' LineID is converted to a string so the check does not depend on its stored type. The
        ' first row in a new table is expected to get 1.
        Assert.Equal({"Dash board", "C7", "Connector", "Li Lei", "1"},
                     {v_Row("WiringBoardName"), v_Row("CarMode"), v_Row("MaterialName"), v_Row("UserName"), CStr(v_Row("LineID"))})
    End Sub

    ''' <summary>
    ''' tblUserInfo.StampTime is a SQL Server timestamp: a copy loaded before another update of
    ''' the row is refused, a freshly loaded one is written and deleted.
    ''' </summary>
    <Fact>
    Public Sub UpdateAndDeleteWithTheTimestampRefuseOnlyAStaleCopy()
        Dim v_User As New QuariTo.clsUserInfoData
        v_User.UserInfoTable.Rows.Add("", "U1", "pw", 0, 0, "Li Lei")
        v_DAL.InsertData(v_User)
        Dim v_Stale As New QuariTo.clsUserInfoData
        ' Both copies are loaded before any change, so they hold the same StampTime value.
        v_DAL.LoadData(New clsWhere, v_Stale)
        Dim v_Fresh As New QuariTo.clsUserInfoData
        v_DAL.LoadData(New clsWhere, v_Fresh)

        v_Fresh.UserInfoTable.Rows(0)("Password") = "new"
        ' This update changes the row's timestamp in the database, which leaves v_Stale holding an
        ' out-of-date value.
        v_DAL.UpdateData(v_Fresh, True)
        v_Stale.UserInfoTable.Rows(0)("Password") = "old"
        ' The exception is caught here and its message is checked at the end, after the reload has
        ' shown that the stale write left the row as it was.
        Dim v_Error As Exception = Assert.ThrowsAny(Of Exception)(Function() v_DAL.UpdateData(v_Stale, True))
        ' Reloading gives v_Fresh the new timestamp. Without it, the delete below would be refused
        ' as well.
        v_DAL.LoadData(New clsWhere, v_Fresh)
        Assert.Equal("new", v_Fresh.UserInfoTable.Rows(0)("Password"))
        ' Delete only marks the row. DeleteData then finds it through its Deleted state.
        v_Fresh.UserInfoTable.Rows(0).Delete()
        v_DAL.DeleteData(v_Fresh, True)

        Assert.Contains("Concurrency violation", v_Error.Message)
        v_DAL.LoadData(New clsWhere, v_Fresh)
        Assert.Equal(0, v_Fresh.UserInfoTable.Rows.Count)
    End Sub

    <Fact>
    Public Sub AUserSavedWithoutAPasswordGetsNone()
        Dim v_User As New QuariTo.clsUserInfoData
        Dim v_Row As DataRow = v_User.UserInfoTable.NewRow()
        v_Row("UserID") = "U1"
        v_User.UserInfoTable.Rows.Add(v_Row)
        ' Only UserID is set, so Password is sent as DBNull. The test expects no default value to
        ' take its place.
        v_DAL.InsertData(v_User)

        v_User = New QuariTo.clsUserInfoData
        v_DAL.LoadData(New clsWhere, v_User)
        Assert.Equal(DBNull.Value, v_User.UserInfoTable.Rows(0)("Password"))
    End Sub

    <Fact>
    Public Sub TheProcedureWrappersSendEachParameterAndReadTheOutputsBack()
        ' The procedure bodies are kept as rows of this table under the procedure's name. The test
        ' then expects ExecProcedure to run the body stored for the wrapper's procedure name.
        v_DAL.ExecSQLNonQuery(New clsParaPackage("create table StandInProcedure (ProcName varchar(100), Body text)"))
        ' Each output comes back as a column named after its parameter. For this body, "T", "M",
        ' "1", "9", "U" and "W" join into "TM19UW", and 40 + 1 gives 41. The search body below
        ' gives "TM12UW" and 42 in the same way.
        StoreProcedure("pr_Altevio_ChartByType", "select @Type || @MemberID || @Parameter1 || @Parameter9 || @UserID || @WhereSQL as [@ReturnMsg], @ReturnValue + 1 as [@ReturnValue]")
        StoreProcedure("pr_Altevio_SearchByType", "select @Type || @MemberID || @Parameter1 || @Parameter2 || @UserID || @WhereSQL as [@ReturnMsg], @ReturnValue + 2 as [@ReturnValue]")
        Dim v_Chart As New QuariTo.pr_Altevio_ChartByType
        v_Chart.Para_Type = "T" : v_Chart.Para_MemberID = "M" : v_Chart.Para_Parameter1 = "1" : v_Chart.Para_Parameter9 = "9"
        v_Chart.Para_UserID = "U" : v_Chart.Para_WhereSQL = "W" : v_Chart.Para_ReturnValue = "40"
        Dim v_Search As New QuariTo.pr_Altevio_SearchByType
        v_Search.Para_Type = "T" : v_Search.Para_MemberID = "M" : v_Search.Para_Parameter1 = "1" : v_Search.Para_Parameter2 = "2"
        v_Search.Para_UserID = "U" : v_Search.Para_WhereSQL = "W" : v_Search.Para_ReturnValue = "40"

        ' No result set is mapped, so Nothing is passed as the data set. The outputs are expected
        ' in the wrapper's Para_ properties.
        v_DAL.ExecProcedure(v_Chart.GetProcedure(), Nothing)
        v_DAL.ExecProcedure(v_Search.GetProcedure(), Nothing)

        Assert.Equal({"TM19UW", "41"}, {v_Chart.Para_ReturnMsg, v_Chart.Para_ReturnValue})
        Assert.Equal({"TM12UW", "42"}, {v_Search.Para_ReturnMsg, v_Search.Para_ReturnValue})
    End Sub

    ''' <summary>
    ''' The name and body travel as parameters, so a body with quotes or || needs no escaping inside
    ''' the insert text.
    ''' </summary>
    Private Sub StoreProcedure(ByVal p_Name As String, ByVal p_Body As String)
        Dim v_Insert As New clsParaPackage("insert into StandInProcedure values (@ProcName, @Body)")
        v_Insert.ParaList = {New clsPara With {.Name = "@ProcName", .Value = p_Name}, New clsPara With {.Name = "@Body", .Value = p_Body}}
        v_DAL.ExecSQLNonQuery(v_Insert)
    End Sub

End Class

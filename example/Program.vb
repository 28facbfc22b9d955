''' <summary>
''' Starts the back end on one database file: creates the QuariTo database from the shipped script,
''' saves a user, a wiring board, a material and a match result, loads the match results back with
''' the names joined, updates and deletes one, and runs pr_Altevio_SearchByType.
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 1 when the argument count is wrong and 0 after a full run. No step below is wrapped
    ''' in a handler, so any failure ends the program with an exception instead of a return code.
    ''' </summary>
    Function Main(ByVal p_Args() As String) As Integer
        If p_Args.Length <> 1 Then
            Console.WriteLine("usage: mono Example.exe <database file>")
            Return 1
        End If
        Factory.Database = Database.MSSQL
        ' The database file given as the only argument becomes the Data Source, and QuariTo is the
        ' catalog. Both settings are made before Factory.GetDAL is called.
        Factory.ConnectionStr = "Data Source=" & p_Args(0) & ";Initial Catalog=QuariTo"
        Dim v_DAL As iDAL = Factory.GetDAL()
        ' QuariTo.sql is read from the running program's directory, not the current directory, and
        ' the whole script is sent as one non-query command.
        v_DAL.ExecSQLNonQuery(New clsParaPackage(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QuariTo.sql"))))

        Dim v_User As New clsUserInfoData
        ' Each table gets its rows before InsertData saves it. The board, material and match
        ' results carry the keys U01, WB01 and M01 saved before them.
        AddRow(v_User.UserInfoTable, clsUserInfoData.USERINFO_USERID, "U01", clsUserInfoData.USERINFO_USERNAME, "Li Lei")
        v_DAL.InsertData(v_User)
        Dim v_Board As New clsWiringBoardData
        AddRow(v_Board.Tables(0), clsWiringBoardData.WIRINGBOARD_WIRINGBOARDID, "WB01", clsWiringBoardData.WIRINGBOARD_WIRINGBOARDNAME, "Dash board",
               clsWiringBoardData.WIRINGBOARD_CARMODE, "C7")
        v_DAL.InsertData(v_Board)
        Dim v_Material As New clsMaterialData
        AddRow(v_Material.Tables(0), clsMaterialData.MATERIAL_MATERIALID, "M01", clsMaterialData.MATERIAL_WIRINGBOARDID, "WB01",
               clsMaterialData.MATERIAL_MATERIALNAME, "Connector")
        v_DAL.InsertData(v_Material)
        Dim v_Results As New clsWiringBoardMatchResultData
        ' The two match results, batches B1 and B2, share the same board, material and operator,
        ' and one InsertData call saves both.
        For Each v_Batch As String In {"B1", "B2"}
            AddRow(v_Results.Tables(0), clsWiringBoardMatchResultData.WIRINGBOARDMATCHRESULT_BATCHID, v_Batch,
                   clsWiringBoardMatchResultData.WIRINGBOARDMATCHRESULT_WIRINGBOARDID, "WB01", clsWiringBoardMatchResultData.WIRINGBOARDMATCHRESULT_MATERIALID, "M01",
                   clsWiringBoardMatchResultData.WIRINGBOARDMATCHRESULT_MATCHFLAG, 1, clsWiringBoardMatchResultData.WIRINGBOARDMATCHRESULT_MATCHDT, Now,
                   clsWiringBoardMatchResultData.WIRINGBOARDMATCHRESULT_OPERATOR, "U01")
        Next
        v_DAL.InsertData(v_Results)

        Dim v_Where As New clsWhere
        ' WiringBoardName is never set on the match-result rows; the condition reaches it through
        ' board WB01 saved earlier. Ordering by LineID decides which row the update and delete
        ' below act on.
        v_Where.AddRow(SQLOperator.Equal, clsWiringBoardMatchResultData.WIRINGBOARDMATCHRESULT_WIRINGBOARDNAME, "Dash board")
        v_Where.OrderBy = clsWiringBoardMatchResultData.WIRINGBOARDMATCHRESULT_LINEID
        v_Results = New clsWiringBoardMatchResultData
        v_DAL.LoadData(v_Where, v_Results)
        ' The count printed next is taken from ReturnValue after GetRowCount runs with the same
        ' condition. LoadData fills the rows themselves.
        v_DAL.GetRowCount(v_Where, v_Results)
        Console.WriteLine("Match results: " & v_Results.ReturnValue)
        For Each v_Row As DataRow In v_Results.Tables(0).Rows
            Console.WriteLine(String.Join(" | ", v_Row("LineID"), v_Row("BatchID"), v_Row("WiringBoardName"), v_Row("CarMode"),
                                          v_Row("MaterialName"), v_Row("UserName"), v_Row("MatchFlag")))
        Next

        ' Row 0, the first by LineID, is changed and row 1 is marked deleted. UpdateData and
        ' DeleteData are then called in that order on the same data set.
        v_Results.Tables(0).Rows(0)(clsWiringBoardMatchResultData.WIRINGBOARDMATCHRESULT_MATCHFLAG) = 0
        v_DAL.UpdateData(v_Results)
        v_Results.Tables(0).Rows(1).Delete()
        v_DAL.DeleteData(v_Results)
        ' A fresh object loaded with an empty clsWhere reads every match result back. Rows(0)
        ' throws if none is left.
        v_Results = New clsWiringBoardMatchResultData
        v_DAL.LoadData(New clsWhere, v_Results)
        Console.WriteLine("After update and delete: " & v_Results.Tables(0).Rows.Count & " result, MatchFlag " & v_Results.Tables(0).Rows(0)("MatchFlag"))

        ' The database stand-in runs a stored procedure from its StandInProcedure table; on a real
        ' server pr_Altevio_SearchByType is the database's own, so the example stores a body here.
        Dim v_Body As New clsParaPackage("create table StandInProcedure (ProcName varchar(100), Body text); insert into StandInProcedure values (@ProcName, @Body)")
        ' The body's second select returns one row whose columns are named @ReturnMsg and
        ' @ReturnValue, like the values printed afterwards from Para_ReturnMsg and
        ' Para_ReturnValue.
        v_Body.ParaList = {NewPara("@ProcName", "pr_Altevio_SearchByType"),
                           NewPara("@Body", "select BatchID, MatchFlag from tblWiringBoardMatchResult where WiringBoardID = @Parameter1;" &
                                            " select 'found' as [@ReturnMsg], count(*) as [@ReturnValue] from tblWiringBoardMatchResult where WiringBoardID = @Parameter1")}
        v_DAL.ExecSQLNonQuery(v_Body)
        Dim v_Search As New pr_Altevio_SearchByType
        v_Search.Para_Parameter1 = "WB01"
        ' The found rows are read afterwards from the table named Result, so the name is added
        ' before ExecProcedure runs.
        v_Search.Mapping.Add("Result")
        Dim v_Found As New DataSet
        v_DAL.ExecProcedure(v_Search.GetProcedure(), v_Found)
        Console.WriteLine("pr_Altevio_SearchByType: " & v_Search.Para_ReturnMsg & ", " & v_Search.Para_ReturnValue & " row(s), batch " & v_Found.Tables("Result").Rows(0)("BatchID"))
        Return 0
    End Function

    ''' <summary>Adds a row with the given column names and values to p_Table.</summary>
    Private Sub AddRow(ByVal p_Table As DataTable, ByVal ParamArray p_NamesAndValues() As Object)
        ' Names sit at even indexes and values at odd ones. An odd count throws
        ' IndexOutOfRangeException on the last name, and a name that is not a column of p_Table
        ' throws ArgumentException.
        Dim v_Row As DataRow = p_Table.NewRow()
        For i As Integer = 0 To p_NamesAndValues.Length - 1 Step 2
            v_Row(CStr(p_NamesAndValues(i))) = p_NamesAndValues(i + 1)
        Next
        p_Table.Rows.Add(v_Row)
    End Sub

    Private Function NewPara(ByVal p_Name As String, ByVal p_Value As String) As clsPara
        ' Only Name and Value are set; the other members keep their defaults.
        Dim v_Para As New clsPara
        v_Para.Name = p_Name
        v_Para.Value = p_Value
        Return v_Para
    End Function

End Module

''' <summary>
''' Checks that GetWhereSQL turns one condition list, built in caller order, into the expected where
''' text for SQL Server, Oracle and Access. Each InlineData row supplies the form that server gives
''' the plain values 1 to 8, and the rest of the expected text is shared by all three.
''' </summary>
Public Class WhereSQLTests

    ''' <summary>
    ''' One where with every operator, the markers and the logic rows, as a caller builds it.
    ''' </summary>
    Private Shared Function MakeWhere() As clsWhere
        Dim v_Where As New clsWhere
        v_Where.AddAndRow(SQLOperator.Equal, "A", "1")
        v_Where.AddAndRow(SQLOperator.NotEqual, "B", "2")
        v_Where.AddOr()
        v_Where.AddBracketLeft()
        ' After the bracket, AddRow adds no connective, which gives "( C >" in the expected text.
        v_Where.AddRow(SQLOperator.Over, "C", "3")
        v_Where.AddAndRow(SQLOperator.OverEqual, "D", "4")
        v_Where.AddBracketRight()
        v_Where.AddAndRow(SQLOperator.Under, "E", "5")
        v_Where.AddAndRow(SQLOperator.UnderEqual, "F", "6")
        v_Where.AddAndRow(SQLOperator.Between, "G", "7", "8")
        v_Where.AddAndRow(SQLOperator.In, "H", "x,y")
        v_Where.AddAndRow(SQLOperator.NotIn, "I", "z")
        v_Where.AddAndRow(SQLOperator.Like, "J", "m")
        v_Where.AddAndRow(SQLOperator.LikeLeft, "K", "n")
        v_Where.AddAndRow(SQLOperator.LikeRight, "L", "o")
        v_Where.AddAnd()
        v_Where.AddNot()
        v_Where.AddRow(SQLOperator.Equal, "M", clsWhere.VALUE_NULL)
        v_Where.AddAndRow(SQLOperator.Equal, "N", clsWhere.VALUE_SPECIAL & "N+1")
        v_Where.AddAndRow(SQLOperator.NotEqual, "O", clsWhere.VALUE_NULL)
        Return v_Where
    End Function

    <Theory>
    <InlineData(Database.MSSQL, "'1'", "'2'", "'3'", "'4'", "'5'", "'6'", "'7'", "'8'")>
    <InlineData(Database.ORACLE, "'1'", "'2'", "'3'", "'4'", "'5'", "'6'", "'7'", "'8'")>
    <InlineData(Database.ACCESS, "CStr('1')", "CStr('2')", "CStr('3')", "CStr('4')", "CStr('5')", "CStr('6')", "CStr('7')", "CStr('8')")>
    Public Sub GetWhereSQLWritesEachOperator(ByVal p_Database As Database, ByVal ParamArray p_Values() As String)
        Dim v_SQL As String = Factory.GetDAL(p_Database).GetWhereSQL(MakeWhere(), "", "")

        ' Between is bracketed with an upper-case And, and In splits its list on commas and quotes
        ' each item. Like puts % on both sides, LikeLeft only after the text and LikeRight only
        ' before it. VALUE_NULL turns = and <> into IS NULL and IS NOT NULL, and a VALUE_SPECIAL
        ' prefix leaves N+1 unquoted. Only the eight plain values take CStr on Access.
        Assert.Equal(" A = " & p_Values(0) & " and B <> " & p_Values(1) & " or ( C > " & p_Values(2) & " and D >= " & p_Values(3) & " )" &
                     " and E < " & p_Values(4) & " and F <= " & p_Values(5) & " and (G between " & p_Values(6) & " And " & p_Values(7) & ")" &
                     " and H in ('x','y') and I not in ('z') and J like '%m%' and K like 'n%' and L like '%o'" &
                     " and not M IS NULL  and N = N+1 and O IS NOT NULL ", v_SQL)
    End Sub

End Class

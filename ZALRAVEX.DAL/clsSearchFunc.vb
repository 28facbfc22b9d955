' Translates between operator names and operator IDs using the tblSQLOperator table of
' clsSQLOperator, and reports whether an operator is flagged IsSingle. Each call builds a new
' clsSQLOperator and scans its rows in order, stopping at the first match, so nothing is cached
' between calls.
Option Compare Text
Imports ZALRAVEX.Query

Friend Class clsSearchFunc
    'QUERYSQL的operator檢索處理
    '透過前台的operator name 找出對應的operator id
    Public Shared Function GetOperator(ByVal p_OperatorName As String) As String
        Dim v_OperatorDS As clsSQLOperator
        Dim v_OperatorDT As DataTable
        Dim v_DtRow As DataRow
        Dim i As Integer

        v_OperatorDS = New clsSQLOperator
        v_OperatorDT = v_OperatorDS.Tables("tblSQLOperator")

        With v_OperatorDT
            For i = 0 To .Rows.Count - 1 Step 1
                v_DtRow = .Rows.Item(i)
                ' Option Compare Text makes this name match case-insensitive, and the first row
                ' with that name wins.
                If v_DtRow.Item("Name").ToString = p_OperatorName Then
                    Return v_DtRow.Item("ID").ToString
                End If
            Next i
        End With

        ' An unknown name yields "" rather than Nothing.
        Return ""
    End Function

    ''' <summary>
    ''' Works as the reverse of GetOperator: it maps an ID to its name, or returns "" when no row
    ''' has that ID.
    ''' </summary>
    Public Shared Function GetOperatorName(ByVal p_Operator As String) As String
        Dim v_OperatorDS As clsSQLOperator
        Dim v_OperatorDT As DataTable
        Dim v_DtRow As DataRow
        Dim i As Integer

        v_OperatorDS = New clsSQLOperator
        v_OperatorDT = v_OperatorDS.Tables("tblSQLOperator")

        With v_OperatorDT
            For i = 0 To .Rows.Count - 1 Step 1
                v_DtRow = .Rows.Item(i)
                If v_DtRow.Item("ID").ToString = p_Operator Then
                    Return v_DtRow.Item("Name").ToString
                End If
            Next i
        End With

        Return ""
    End Function

    ''' <summary>
    ''' Unknown IDs give False.
    ''' </summary>
    Public Shared Function IsOperatorSingle(ByVal p_Operator As String) As Boolean
        Dim v_Result As Boolean = False
        Dim v_OperatorDS As clsSQLOperator
        Dim v_OperatorDT As DataTable
        Dim v_DtRow As DataRow
        Dim i As Integer

        v_OperatorDS = New clsSQLOperator
        v_OperatorDT = v_OperatorDS.Tables("tblSQLOperator")

        With v_OperatorDT
            For i = 0 To .Rows.Count - 1 Step 1
                v_DtRow = .Rows.Item(i)
                If v_DtRow.Item("ID").ToString = p_Operator Then
                    ' IsSingle must hold a value that CBool can convert. Because of Exit For, only
                    ' the first row with the ID is checked.
                    If CBool(v_DtRow.Item("IsSingle")) Then
                        v_Result = True
                    End If
                    Exit For
                End If
            Next i
        End With

        Return v_Result
    End Function

End Class

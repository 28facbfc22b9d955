Imports System
Imports System.Resources.ResourceManager
Imports System.Data
Imports ZALRAVEX.Query
''' <summary>
''' Members take implicit values from 0 in declared order, so Datetime is 0 and Varchar is 6.
''' Inserting a member shifts every later value, which matters wherever these numbers are stored or
''' compared.
''' </summary>
Public Enum MyDBType
Datetime
Image
[Int]
Number
Nvarchar
Text
Varchar
End Enum
''' <summary>
''' Values are implicit as well: MSSQL is 0, MSSQL2005 is 1, ORACLE is 2 and ACCESS is 3.
''' </summary>
Public Enum Database
    MSSQL
    MSSQL2005
    [ORACLE]
    ACCESS
End Enum
''' <summary>
''' The transaction and connection subs take no arguments, so an implementation keeps the open
''' connection and any transaction as its own state behind the Connection property. BeginConnection
''' or BeginTrans must therefore come before the calls that rely on them.
''' </summary>
Public Interface iDAL
    Property Connection() As System.Data.IDbConnection
    Property ConnectionStr() As String
    Function GetWhereSQL(ByVal p_Where As clsWhere, ByVal p_ClassName As String, ByVal p_TableName As String) As String
    Function GetRowCount(ByVal p_Where As clsWhere, ByVal p_ReturnData As clsData, Optional ByVal p_TableName As String = "") As String
    Function LoadDataSimpleTable(ByVal p_Where As clsWhere, ByVal p_ReturnData As clsData, Optional ByVal p_TableName As String = "") As String
    Function LoadTableBySelectField(ByVal p_Where As ZALRAVEX.Query.clsWhere, ByVal p_ReturnTable As System.Data.DataTable, ByVal p_ClassName As String, ByVal p_TableName As String) As String
    Function LoadDDClassInfoData() As DD.clsDDClassInfoData
    Function LoadData(ByVal p_Where As clsWhere, ByVal p_ReturnData As clsData, Optional ByVal p_TableName As String = "") As String
    Function DeleteDataBySQL(ByVal p_Data As clsData, ByVal p_Where As clsWhere, Optional ByVal p_TableName As String = "") As String
    Function DeleteData(ByVal p_Data As clsData, Optional ByVal p_UseTimeStamp As Boolean = False, Optional ByVal p_TableName As String = "") As String
    Function InsertData(ByVal p_Data As clsData, Optional ByVal p_TableName As String = "") As String
    Function UpdateData(ByVal p_Data As clsData, Optional ByVal p_UseTimeStamp As Boolean = False, Optional ByVal p_TableName As String = "") As String
    Function GetDBTime() As Date
    Function CheckWhereSQL(ByVal p_Data As clsData, ByVal p_Where As clsWhere) As String
    Function CheckSQL(ByVal p_SQL As String) As String
    Function ExecSQL(ByVal p_DataPara As clsParaPackage, ByVal p_clsData As DataSet) As String


    Function ExecSQLNonQuery(ByVal p_DataPara As clsParaPackage) As String
    Function ExecProcedure(ByVal p_Proc As clsProcedure, ByVal p_DataSet As System.Data.DataSet) As String
    Sub BeginTrans()
    Sub CommitTrans()
    Sub RollbackTrans()
    Sub BeginConnection()
    Sub CloseConnection()
    Function TestConnection(p_ConnectionStr As String) As String
End Interface
''' <summary>
''' The values are fixed explicitly because clsOracleMake concatenates them into DataView RowFilter
''' text, such as "IsPrimary=1" and "IsIdentity=0". They must match the flag numbers stored in
''' zdDDClassInfo.
''' </summary>
Enum YesNo
    Yes = 1
    No = 0
End Enum
''' <summary>
''' Selects the stored-procedure suffix in clsOracleMake.GetPackageProcName: Insert gives _INSERT,
''' Update gives _UPDATE and Delete gives _DELETE.
''' </summary>
Enum TableAct
    Insert = 0
    Update = 1
    Delete = 2
End Enum

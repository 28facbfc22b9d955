' Builds the same kind of clsProcedure as pr_Altevio_ChartByType, but with eight parameters
' instead of fifteen. The constructor creates and fills all eight clsPara entries, and the Para_
' properties index straight into them. Because Parameter3 to Parameter9 are absent, every slot
' after Parameter2 shifts down: ReturnMsg sits at 3 and WhereSQL at 7. GetProcedure hands out the
' same object the properties write to.
Imports ZALRAVEX.DAL
''' <summary>
''' Typed wrapper for pr_Altevio_SearchByType. It has the same layout as pr_Altevio_ChartByType
''' but only Parameter1 and Parameter2, so the slot numbers differ.
''' </summary>
Public Class pr_Altevio_SearchByType

    ''' <summary>
    ''' The one clsProcedure this instance works on. It is created in New and read by every
    ''' property.
    ''' </summary>
    Dim v_Procedure As clsProcedure
#Region "Define Parameter"
    ''' <summary>
    ''' Forwards clsProcedure.Mapping unchanged; this class neither fills nor reads it.
    ''' </summary>
    Public ReadOnly Property Mapping() As List(Of String)
        Get
            Return v_Procedure.Mapping
        End Get
    End Property
    ''' <summary>
    ''' Indexes here run from 0 to 7 and must match the order set in New. They are not
    ''' interchangeable with pr_Altevio_ChartByType, where ReturnMsg is slot 10 rather than 3.
    ''' </summary>
    Public Property Para_MemberID() As String
        Get
            Return v_Procedure.ProcParas(0).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(0).Value = value
        End Set
    End Property
    ''' <summary>
    ''' Parameter1 and Parameter2 use slots 1 and 2, each a VarChar of size 8000.
    ''' </summary>
    Public Property Para_Parameter1() As String
        Get
            Return v_Procedure.ProcParas(1).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(1).Value = value
        End Set
    End Property
    Public Property Para_Parameter2() As String
        Get
            Return v_Procedure.ProcParas(2).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(2).Value = value
        End Set
    End Property
    ''' <summary>
    ''' Slot 3 is InputOutput, so the procedure can return a message here, and any value set
    ''' beforehand is also sent.
    ''' </summary>
    Public Property Para_ReturnMsg() As String
        Get
            Return v_Procedure.ProcParas(3).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(3).Value = value
        End Set
    End Property
    ''' <summary>
    ''' Slot 4 is InputOutput with size 100. In pr_Altevio_ChartByType the same parameter is slot
    ''' 11.
    ''' </summary>
    Public Property Para_ReturnValue() As String
        Get
            Return v_Procedure.ProcParas(4).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(4).Value = value
        End Set
    End Property
    ''' <summary>
    ''' Type, UserID and WhereSQL take slots 5, 6 and 7, sized 50, 50 and 8000.
    ''' </summary>
    Public Property Para_Type() As String
        Get
            Return v_Procedure.ProcParas(5).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(5).Value = value
        End Set
    End Property
    Public Property Para_UserID() As String
        Get
            Return v_Procedure.ProcParas(6).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(6).Value = value
        End Set
    End Property
    Public Property Para_WhereSQL() As String
        Get
            Return v_Procedure.ProcParas(7).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(7).Value = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Creates all eight entries in order before attaching them, so each property index from 0 to 7
    ''' points at a filled clsPara.
    ''' </summary>
    Public Sub New()
        v_Procedure = New clsProcedure
        v_Procedure.ProcName = "pr_Altevio_SearchByType"

        ' The 7 is the upper bound, giving 8 elements indexed 0 to 7. Raising it is the first step
        ' when adding a parameter.
        Dim v_ProcParas(7) As clsPara

        v_ProcParas(0) = New clsPara
        v_ProcParas(0).Name = "@MemberID"
        v_ProcParas(0).Direction = ParameterDirection.Input
        v_ProcParas(0).DBType = MyDBType.VarChar
        v_ProcParas(0).Size = 50

        v_ProcParas(1) = New clsPara
        v_ProcParas(1).Name = "@Parameter1"
        v_ProcParas(1).Direction = ParameterDirection.Input
        v_ProcParas(1).DBType = MyDBType.VarChar
        v_ProcParas(1).Size = 8000

        v_ProcParas(2) = New clsPara
        v_ProcParas(2).Name = "@Parameter2"
        v_ProcParas(2).Direction = ParameterDirection.Input
        v_ProcParas(2).DBType = MyDBType.VarChar
        v_ProcParas(2).Size = 8000

        v_ProcParas(3) = New clsPara
        v_ProcParas(3).Name = "@ReturnMsg"
        ' As with ReturnValue below, InputOutput means the slot carries a value both into and out
        ' of the procedure.
        v_ProcParas(3).Direction = ParameterDirection.InputOutput
        v_ProcParas(3).DBType = MyDBType.VarChar
        v_ProcParas(3).Size = 8000

        v_ProcParas(4) = New clsPara
        v_ProcParas(4).Name = "@ReturnValue"
        v_ProcParas(4).Direction = ParameterDirection.InputOutput
        v_ProcParas(4).DBType = MyDBType.VarChar
        v_ProcParas(4).Size = 100

        v_ProcParas(5) = New clsPara
        v_ProcParas(5).Name = "@Type"
        v_ProcParas(5).Direction = ParameterDirection.Input
        v_ProcParas(5).DBType = MyDBType.VarChar
        v_ProcParas(5).Size = 50

        v_ProcParas(6) = New clsPara
        v_ProcParas(6).Name = "@UserID"
        v_ProcParas(6).Direction = ParameterDirection.Input
        v_ProcParas(6).DBType = MyDBType.VarChar
        v_ProcParas(6).Size = 50

        v_ProcParas(7) = New clsPara
        v_ProcParas(7).Name = "@WhereSQL"
        v_ProcParas(7).Direction = ParameterDirection.Input
        v_ProcParas(7).DBType = MyDBType.VarChar
        v_ProcParas(7).Size = 8000

        ' The array is attached only once every entry exists, so the procedure object never holds
        ' a partial list.
        v_Procedure.ProcParas = v_ProcParas
    End Sub
    ''' <summary>
    ''' Returns the same instance the properties modify, not a copy.
    ''' </summary>
    Public Function GetProcedure() As clsProcedure
        Return v_Procedure
    End Function
End Class

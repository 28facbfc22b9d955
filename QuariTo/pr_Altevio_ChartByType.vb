' Describes one stored-procedure call as a clsProcedure that the constructor fills with the
' procedure name and fifteen clsPara entries. Each entry gets a name, a VarChar type, a size and a
' direction. The Para_ properties then read and write Value on fixed slot indexes that must stay
' in step with the order used in New. GetProcedure returns that same object, so values set through
' the properties before or after the call travel with it. Only the ReturnMsg and ReturnValue slots
' are InputOutput, so they are the ones the procedure can send values back through.
Imports ZALRAVEX.DAL
''' <summary>
''' Typed wrapper for the pr_Altevio_ChartByType stored procedure. Each Para_ property reads or
''' writes one slot of the parameter array built in New.
''' </summary>
Public Class pr_Altevio_ChartByType

    ''' <summary>
    ''' The single clsProcedure shared by every property and by GetProcedure. It is created in New,
    ''' so each accessor relies on the constructor having run.
    ''' </summary>
    Dim v_Procedure As clsProcedure
#Region "Define Parameter"
    ''' <summary>
    ''' Passes straight through to clsProcedure.Mapping; nothing in this class fills or reads that
    ''' list.
    ''' </summary>
    Public ReadOnly Property Mapping() As List(Of String)
        Get
            Return v_Procedure.Mapping
        End Get
    End Property
    Public Property Para_MemberID() As String
        Get
            Return v_Procedure.ProcParas(0).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(0).Value = value
        End Set
    End Property
    ''' <summary>
    ''' Parameter1 through Parameter9 occupy slots 1 to 9 in order, each a VarChar of size 8000.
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
    Public Property Para_Parameter3() As String
        Get
            Return v_Procedure.ProcParas(3).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(3).Value = value
        End Set
    End Property
    Public Property Para_Parameter4() As String
        Get
            Return v_Procedure.ProcParas(4).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(4).Value = value
        End Set
    End Property
    Public Property Para_Parameter5() As String
        Get
            Return v_Procedure.ProcParas(5).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(5).Value = value
        End Set
    End Property
    Public Property Para_Parameter6() As String
        Get
            Return v_Procedure.ProcParas(6).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(6).Value = value
        End Set
    End Property
    Public Property Para_Parameter7() As String
        Get
            Return v_Procedure.ProcParas(7).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(7).Value = value
        End Set
    End Property
    Public Property Para_Parameter8() As String
        Get
            Return v_Procedure.ProcParas(8).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(8).Value = value
        End Set
    End Property
    Public Property Para_Parameter9() As String
        Get
            Return v_Procedure.ProcParas(9).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(9).Value = value
        End Set
    End Property
    ''' <summary>
    ''' Slot 10 is InputOutput. Any value set here is sent in, and the procedure can also write a
    ''' message back into it.
    ''' </summary>
    Public Property Para_ReturnMsg() As String
        Get
            Return v_Procedure.ProcParas(10).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(10).Value = value
        End Set
    End Property
    ''' <summary>
    ''' Slot 11 is InputOutput with a size of 100, much smaller than the 8000 used for ReturnMsg.
    ''' </summary>
    Public Property Para_ReturnValue() As String
        Get
            Return v_Procedure.ProcParas(11).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(11).Value = value
        End Set
    End Property
    ''' <summary>
    ''' Slots 12 to 14 follow the return slots: Type (size 50), then UserID (size 50), then WhereSQL
    ''' (size 8000).
    ''' </summary>
    Public Property Para_Type() As String
        Get
            Return v_Procedure.ProcParas(12).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(12).Value = value
        End Set
    End Property
    Public Property Para_UserID() As String
        Get
            Return v_Procedure.ProcParas(13).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(13).Value = value
        End Set
    End Property
    ''' <summary>
    ''' The last slot, 14, is also the array's upper bound in New, so adding a parameter means
    ''' raising that bound and renumbering any later slots.
    ''' </summary>
    Public Property Para_WhereSQL() As String
        Get
            Return v_Procedure.ProcParas(14).Value
        End Get
        Set(ByVal value As String)
            v_Procedure.ProcParas(14).Value = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Fills every slot from 0 to 14 before attaching the array, so no property reaches an empty
    ''' entry.
    ''' </summary>
    Public Sub New()
        v_Procedure = New clsProcedure
        v_Procedure.ProcName = "pr_Altevio_ChartByType"

        ' In VB the 14 is the upper bound, so this array holds 15 elements, indexed 0 to 14,
        ' matching the fifteen Para_ properties.
        Dim v_ProcParas(14) As clsPara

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
        v_ProcParas(3).Name = "@Parameter3"
        v_ProcParas(3).Direction = ParameterDirection.Input
        v_ProcParas(3).DBType = MyDBType.VarChar
        v_ProcParas(3).Size = 8000

        v_ProcParas(4) = New clsPara
        v_ProcParas(4).Name = "@Parameter4"
        v_ProcParas(4).Direction = ParameterDirection.Input
        v_ProcParas(4).DBType = MyDBType.VarChar
        v_ProcParas(4).Size = 8000

        v_ProcParas(5) = New clsPara
        v_ProcParas(5).Name = "@Parameter5"
        v_ProcParas(5).Direction = ParameterDirection.Input
        v_ProcParas(5).DBType = MyDBType.VarChar
        v_ProcParas(5).Size = 8000

        v_ProcParas(6) = New clsPara
        v_ProcParas(6).Name = "@Parameter6"
        v_ProcParas(6).Direction = ParameterDirection.Input
        v_ProcParas(6).DBType = MyDBType.VarChar
        v_ProcParas(6).Size = 8000

        v_ProcParas(7) = New clsPara
        v_ProcParas(7).Name = "@Parameter7"
        v_ProcParas(7).Direction = ParameterDirection.Input
        v_ProcParas(7).DBType = MyDBType.VarChar
        v_ProcParas(7).Size = 8000

        v_ProcParas(8) = New clsPara
        v_ProcParas(8).Name = "@Parameter8"
        v_ProcParas(8).Direction = ParameterDirection.Input
        v_ProcParas(8).DBType = MyDBType.VarChar
        v_ProcParas(8).Size = 8000

        v_ProcParas(9) = New clsPara
        v_ProcParas(9).Name = "@Parameter9"
        v_ProcParas(9).Direction = ParameterDirection.Input
        v_ProcParas(9).DBType = MyDBType.VarChar
        v_ProcParas(9).Size = 8000

        ' ReturnMsg and ReturnValue are set to InputOutput rather than Output, so whatever the
        ' caller set beforehand is also passed to the procedure.
        v_ProcParas(10) = New clsPara
        v_ProcParas(10).Name = "@ReturnMsg"
        v_ProcParas(10).Direction = ParameterDirection.InputOutput
        v_ProcParas(10).DBType = MyDBType.VarChar
        v_ProcParas(10).Size = 8000

        v_ProcParas(11) = New clsPara
        v_ProcParas(11).Name = "@ReturnValue"
        v_ProcParas(11).Direction = ParameterDirection.InputOutput
        v_ProcParas(11).DBType = MyDBType.VarChar
        v_ProcParas(11).Size = 100

        v_ProcParas(12) = New clsPara
        v_ProcParas(12).Name = "@Type"
        v_ProcParas(12).Direction = ParameterDirection.Input
        v_ProcParas(12).DBType = MyDBType.VarChar
        v_ProcParas(12).Size = 50

        v_ProcParas(13) = New clsPara
        v_ProcParas(13).Name = "@UserID"
        v_ProcParas(13).Direction = ParameterDirection.Input
        v_ProcParas(13).DBType = MyDBType.VarChar
        v_ProcParas(13).Size = 50

        v_ProcParas(14) = New clsPara
        v_ProcParas(14).Name = "@WhereSQL"
        v_ProcParas(14).Direction = ParameterDirection.Input
        v_ProcParas(14).DBType = MyDBType.VarChar
        v_ProcParas(14).Size = 8000

        ' The array is attached only after all fifteen entries exist, so the procedure object
        ' never holds a partly built parameter list.
        v_Procedure.ProcParas = v_ProcParas
    End Sub
    ''' <summary>
    ''' Returns the live instance, not a copy. Property changes made after this call still show up
    ''' in the object the caller holds.
    ''' </summary>
    Public Function GetProcedure() As clsProcedure
        Return v_Procedure
    End Function
End Class

' Stands in for the host's library Mellaria.SAF.SAFTypeLibNET: the types through which a plug-in
' reaches the host's data and talks to the user.
Imports Mellaria.SAF.SAFCompNET.frmImpMessagesBase

Namespace Mellaria.SAF.SAFTypeLibNET
    Public Enum enuSAFNotifies
        Start
        Status
        Message
        [Stop]
    End Enum

    Public Enum SAFRecordSetType
        dynaset
    End Enum

    Public Interface ISAFCallback
        Function MsgBox(ByVal ID As Integer, ByVal Prompt As String, ByVal Style As MsgBoxSTYLE, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As MsgBoxResult
        ''' <summary>Progress and messages; False asks the plug-in to cancel.</summary>
        Function Notify(ByVal ID As Integer, ByVal Kind As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) As Boolean
    End Interface

    Public Interface ISAFObject
        ReadOnly Property SAFConnect As ISAFConnect
        ''' <summary>The current row's value; Nothing for a database null or when there is no row.</summary>
        Function Field(ByVal Name As String) As Object
        ReadOnly Property Count As Integer
        Sub FirstRec()
        Sub NextRec()
        ReadOnly Property EOF As Boolean
        ReadOnly Property SAFType As String
        ReadOnly Property Filter As String
    End Interface

    Public Interface ISAFApplication
        Function InitObject(ByVal Name As String, ByVal Fields As String, ByVal Filter As String, ByVal Order As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property UserID As Integer
        ReadOnly Property Parent As ISAFApplication
        Function GetOption(ByVal UserID As Integer, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Object, Optional ByVal Reserved As Object = Nothing) As Object
    End Interface
End Namespace

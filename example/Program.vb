' Plays the host's part: opens a data file, loads INF14Exp through ISAFImportExportNET and exports
' one declaration, talking to the user on the console.
Imports Mellaria.SAF.SAFCompNET.frmImpMessagesBase
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Module Program
    ''' <summary>
    ''' Answers the plug-in's questions and notices on the console, so the export can run without
    ''' the host's windows.
    ''' </summary>
    Private Class ConsoleCallback
        Implements ISAFCallback

        ''' <summary>A Yes/No question reads a line: one starting with y or j is Yes, anything else No.</summary>
        Public Function MsgBox(ByVal ID As Integer, ByVal Prompt As String, ByVal Style As MsgBoxSTYLE, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As MsgBoxResult Implements ISAFCallback.MsgBox
            Console.WriteLine(Prompt)
            ' A style without the YesNo flag, such as Information alone, only prints the prompt
            ' and answers Ok without waiting for input.
            If (Style And MsgBoxSTYLE.YesNo) <> MsgBoxSTYLE.YesNo Then Return MsgBoxResult.Ok
            Dim answer As String = Console.ReadLine()
            ' AndAlso keeps answer(0) from being read on an empty line; Nothing at the end of
            ' input also compares equal to "" in Visual Basic, so both give No.
            Return If(answer <> "" AndAlso "yj".Contains(Char.ToLower(answer(0))), MsgBoxResult.Yes, MsgBoxResult.No)
        End Function

        Public Function Notify(ByVal ID As Integer, ByVal Kind As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) As Boolean Implements ISAFCallback.Notify
            ' Notices with empty text, such as the start notice, print nothing; always returning
            ' True never asks the plug-in to cancel.
            If Text <> "" Then Console.WriteLine(Text)
            Return True
        End Function
    End Class

    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.WriteLine("usage: INF14Example.exe DATAFILE DECLARATION-ID OUTPUTFILE [eng|est]")
            Return 2
        End If
        ' Any fourth argument other than "est" leaves the language at its English default.
        If args.Length > 3 AndAlso args(3) = "est" Then SAFServFunctions.SAFLang = languages.langEst

        Dim connect As New SAFDataSetConnect(args(0), 1)
        Dim declaration As ISAFObject = connect.Parent.InitObject("WPINF14", "", "ID=" & args(1), "", SAFRecordSetType.dynaset)
        Dim plugin As ISAFImportExportNET = New Mellaria.SAF.SAFINF14Export.INF14Exp
        plugin.Callback = New ConsoleCallback
        ' SetOptions runs before FileMask is read, because it sets the mask for this declaration.
        plugin.SetOptions(declaration, args(1))
        Console.WriteLine("Save as: " & ParamsValue(plugin.Properties, {"FileMask"}))
        plugin.ExportData(declaration, args(1), args(2))
        Return 0
    End Function
End Module

' Stands in for the host's library Mellaria.SAF.SAFPluginNET: the interface the host loads a plug-in through.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.SAFPluginNET
    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As ISAFCallback
        Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object
        Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean
        Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object
        Property Properties As ISAFParams
        ReadOnly Property ImportFileMask As String
        Property Mode As String
        Property IsNETPlugin As Boolean
    End Interface
End Namespace

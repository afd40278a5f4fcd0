' Holds a table of interface captions and messages, one row per safStrings ID and one column per
' language value. LoadSAFStrings must run before SStr, since strArray is only allocated and filled
' there, each entry going through Map_Str. SStr reads the column for the current SAFLang, falls
' back to the English column when that entry is empty, and then fills any "%s" placeholders from
' its parameters.
Option Compare Text

Imports Mellaria.SAF
Imports Mellaria.SAF.ServFunctions
Module UIStrings
    ''' <summary>
    ''' str_First and str_Last only bound the valid IDs, and SStr rejects both of them; new IDs must
    ''' go between them so that the ReDim in LoadSAFStrings sizes a row for them.
    ''' </summary>
    Enum safStrings
        str_First = 0

        strIFileMask
        strmboxAbort
        strmboxCancel
        strmboxHelp
        strmboxIgnore
        strmboxNo
        strmboxOK
        strmboxRetry
        strmboxYes
        strmboxReport
        strmboxDontDisplay
        strYes
        strNo
        msg_ExSuccess
        msg_ExError
        msg_OverwriteFile
        msg_DontExist
        msg_CannotExport
        msg_MustBeSameYear
        msg_MustBe2006OrGreater
        msg_RegNo
        msg_Export
        msg_sav

        str_Last
    End Enum

    '*******************
    'Public Funcs
    '*******************
    Dim strArray(,) As String

    Function SStr(ByVal sID As safStrings, ParamArray Params() As String) As String
        Dim sTmp As String
        Dim i As Integer, j As Integer
        sTmp = ""
        ' ID 0, str_Last or anything outside that range gives an empty string.
        If sID > 0 And sID < safStrings.str_Last Then
            ' A SAFLang outside langEng..langRus skips this lookup, so the English text is used.
            If SAFServFunctions.SAFLang >= languages.langEng And SAFServFunctions.SAFLang <= languages.langRus Then
                sTmp = strArray(sID, SAFServFunctions.SAFLang)
            End If
            ' An ID that was never mapped has no text in any column, so it still comes back empty.
            If Len(sTmp) = 0 Then sTmp = strArray(sID, languages.langEng)
            ' With no parameters, any "%s" stays in the text as it is.
            If UBound(Params) >= 0 Then
                Dim sArray() As String
                ' The split pieces and the parameters are joined in turn. For the file mask with
                ' one parameter "_A", the pieces are "INF14 export file (*", ".xml)|*" and ".xml",
                ' which gives "INF14 export file (*_A.xml)|*.xml". Any extra parameters are added
                ' at the end.
                sArray = Split(sTmp, "%s")
                sTmp = ""
                j = UBound(Params)
                If UBound(sArray) > j Then j = UBound(sArray)
                For i = 0 To j
                    If i <= UBound(sArray) Then sTmp = sTmp + sArray(i)
                    If i <= UBound(Params) Then sTmp = sTmp + Params(i)
                Next i
            End If
        Else
            sTmp = ""
        End If
        SStr = sTmp
    End Function

    ''' <summary>
    ''' The Estonian and Russian columns copy the English text when they are empty. No call here
    ''' passes s_Rus, so Russian always shows English.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")
        strArray(sID, languages.langEng) = s_Eng
        strArray(sID, languages.langEst) = IIf(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, languages.langRus) = IIf(Len(s_Rus) > 0, s_Rus, s_Eng)

    End Sub

    Public Sub LoadSAFStrings()

        ' Resizing clears all earlier entries, so every call rebuilds the whole table.
        ReDim strArray(safStrings.str_Last, 5)

        Map_Str(safStrings.strIFileMask, "INF14 export file (*%s.xml)|*%s.xml", "INF14 andmevahetusfail (*%s.xml)|*%s.xml")
        Map_Str(safStrings.strYes, "Yes", "Jah")
        Map_Str(safStrings.strNo, "No", "Ei")

        Map_Str(safStrings.msg_ExSuccess, "Data exported successfully", "Andmete eksport lõppes edukalt")
        Map_Str(safStrings.msg_ExError, "Export error - aborted. File can be already opened.", "Viga ekspordil - katkestatud. Fail võib olla juba avatud.")
        Map_Str(safStrings.msg_OverwriteFile, "File already exists. Overwrite?", "Selline fail on juba olemas, kas kirjutada üle?")
        Map_Str(safStrings.msg_DontExist, "Report has no data.", "Andmed puuduvad.")
        Map_Str(safStrings.msg_CannotExport, "Export failed. Invalid data.", "Viga ekspordil - katkestatud. Mõned andmed puuduvad.")
        Map_Str(safStrings.msg_MustBe2006OrGreater, "Yearnumber must be 2006 or greater", "Aastanumber peab olema 2006 või suurem")
        Map_Str(safStrings.msg_MustBeSameYear, "First and last date must be in the same year", "Aruande kuupäevad peavad olema samas aastas")
        Map_Str(safStrings.msg_RegNo, "Own company register code is missing.", "Omafirma registrikood puudub.")
        Map_Str(safStrings.msg_Export, "Exporting data... ", "Andmete eksportimine...")
        Map_Str(safStrings.msg_sav, "Saving data file...", "Andmete faili salvestamine...")


        ' "&" marks the next letter as the access key for the caption.
        Map_Str(safStrings.strmboxOK, "&OK", "&OK")
        Map_Str(safStrings.strmboxAbort, "&Abort", "K&atkesta")
        Map_Str(safStrings.strmboxCancel, "&Cancel", "Ka&tkesta")
        Map_Str(safStrings.strmboxIgnore, "&Ignore", "&Ignoreeri")
        Map_Str(safStrings.strmboxHelp, "&Help", "A&bi")
        Map_Str(safStrings.strmboxNo, "&No", "&Ei")
        Map_Str(safStrings.strmboxRetry, "&Retry", "P&roovi veel")
        Map_Str(safStrings.strmboxYes, "&Yes", "&Jah")
        Map_Str(safStrings.strmboxReport, "Re&port...", "Re&port...")
        Map_Str(safStrings.strmboxDontDisplay, "&Don't display this dialog", "Ära seda dialoogi enam &näita")
    End Sub


End Module

' Exports one report record as an XML file: it loads the record's three child row sets (car rows,
' education rows and loan rows) plus the owner company's registration code, builds the whole
' document in one string, and only then writes it as UTF-8. The host assigns the callback through
' Callback before ExportData, because export uses it for prompts, progress and cancellation.
' SetOptions and the constructor fill the shared parameter set that Properties exposes. ExportData
' leaves through the IEHND and IHND labels: cancellations and normal completion fall through both,
' while a runtime error jumps straight to IHND, which logs and reports it.
Option Compare Text

Imports Mellaria.SAF.SAFCompNET.frmImpMessagesBase
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports UIStrings
Imports UIStrings.safStrings
Imports System.Text

Public Class INF14Exp
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Host callback used for message boxes and progress notifications. ExportData calls it without
    ''' a Nothing check outside its exit handlers, so Callback must be set first.
    ''' </summary>
    Private mCallback As Mellaria.SAF.SAFTypeLibNET.ISAFCallback

    ' SAF properties
    Private me_Properties As SAFParamsTypeLib.ISAFParams
    Private me_SAFObject As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Untyped selection that SetFilter reads: an array of IDs, a single numeric ID, or a filter
    ''' string.
    ''' </summary>
    Private me_Selection
    ''' <summary>
    ''' Working copy of the target path. SetFileName may append ".xml" to it, while error logs still
    ''' use the FileName argument as passed.
    ''' </summary>
    Private me_FileName As String

    ' personaalsed propertid ja variblid
    Private TempPath, TempFile As String
    Private tmpFilter As String

    Private WriteOnly Property ISAFImportExportNET_Callback() As SAFTypeLibNET.ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal Value As SAFTypeLibNET.ISAFCallback)
            mCallback = Value
        End Set
    End Property

    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData

        Dim OutputWasOpen As Boolean
        Dim aasta, kvartal, regNo As String
        Dim amount As Double
        Dim appErr As String = ""

        Dim output As System.IO.StreamWriter = Nothing

        Dim WRInf14Auto, WRInf14Education, WRInf14Loan, GRCompany As SAFTypeLibNET.ISAFObject
        Dim WRCount, EducationCount, LoanCount, AllCount As Integer
        Dim WRExpenses, workersCount As Integer
        Dim WRListStep As Double
        Dim WRListRowCount As Integer


        On Error GoTo IHND

        me_FileName = FileName

        ' Each child set is filtered on the parent record's ID, so only rows that belong to this
        ' report are exported.
        WRInf14Auto = SAFObject.SAFConnect.Parent.InitObject("WPINF14Row", "", "IDWPINF14=" & SAFObject.Field("ID"), "", SAFTypeLibNET.SAFRecordSetType.dynaset)
        WRInf14Education = SAFObject.SAFConnect.Parent.InitObject("WPInf14Education", "", "IDWPINF14=" & SAFObject.Field("ID"), "", SAFTypeLibNET.SAFRecordSetType.dynaset)
        WRInf14Loan = SAFObject.SAFConnect.Parent.InitObject("WPInf14Loan", "", "IDWPINF14=" & SAFObject.Field("ID"), "", SAFTypeLibNET.SAFRecordSetType.dynaset)

        '***************    SAF processing    *************
        SetFileName()

        ' verifying that file doesn't exists; If there exists then ask to overwrite
        On Error Resume Next
        If System.IO.File.Exists(me_FileName) Then
            ' Answering No jumps to IEHND before anything is opened, so the existing file is left
            ' as it was.
            If mCallback.MsgBox(123, SStr(msg_OverwriteFile), MsgBoxSTYLE.YesNo Or MsgBoxSTYLE.Question, "", "", 0) = MsgBoxResult.No Then GoTo IEHND
        End If
        On Error GoTo IHND

        WRCount = WRInf14Auto.Count
        EducationCount = WRInf14Education.Count
        LoanCount = WRInf14Loan.Count
        AllCount = WRCount + EducationCount + LoanCount

        WRExpenses = SAFObject.Field("c22200_kulud_kokku")
        workersCount = SAFObject.Field("c22210_tootajate_arv")

        ' Export goes ahead if there are any rows or any nonzero total. WRListStep splits 100%
        ' over the rows plus one: with AllCount 3 it is 25, and WRListRowCount starts at 2 so the
        ' first row already reports 50%.
        If AllCount <> 0 Or WRExpenses <> 0 Or workersCount <> 0 Then
            WRListStep = 100 / (AllCount + 1)
            WRListRowCount = 2
        Else
            mCallback.MsgBox(123, SStr(msg_DontExist), MsgBoxSTYLE.Exclamation, "", "", 0)
            GoTo IEHND
        End If

        ' Both dates must fall in the same year, checked before the minimum-year test.
        If Year(SAFObject.Field("BeginDate")) <> Year(SAFObject.Field("EndDate")) Then ' begin and end date must be in same year
            mCallback.MsgBox(1, SStr(msg_MustBeSameYear), MsgBoxSTYLE.Exclamation, "", "", 0)
            GoTo IEHND
        ElseIf Year(SAFObject.Field("BeginDate")) < 2006 Or Year(SAFObject.Field("EndDate")) < 2006 Then ' only year 2006 or greater
            mCallback.MsgBox(1, SStr(msg_MustBe2006OrGreater), MsgBoxSTYLE.Exclamation, "", "", 0)
            GoTo IEHND
        End If

        ' Start announces AllCount + 1 steps. A False return from either Notify means the host
        ' cancelled, and the export stops without writing.
        If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.Start, "", AllCount + 1) Then GoTo IEHND
        If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.Status, "", 1) Then GoTo IEHND ' label formation

        aasta = Year(SAFObject.Field("EndDate"))

        ' The quarter comes from EndDate's month: 1 to 3 gives 1, 4 to 6 gives 2, 7 to 9 gives 3,
        ' and anything else gives 4. An EndDate in May gives "2".
        If Month(SAFObject.Field("EndDate")) < 4 Then
            kvartal = "1"
        ElseIf Month(SAFObject.Field("EndDate")) > 3 And Month(SAFObject.Field("EndDate")) < 7 Then
            kvartal = "2"
        ElseIf Month(SAFObject.Field("EndDate")) > 6 And Month(SAFObject.Field("EndDate")) < 10 Then
            kvartal = "3"
        Else
            kvartal = "4"
        End If

        '*** Reg.No. from GrCompany Table *** 
        Dim GRCompany_ID As Integer = SAFObject.SAFConnect.GetOption(SAFObject.SAFConnect.UserID, "Owner", "GRCompany", "", False)
        GRCompany = SAFObject.SAFConnect.Parent.InitObject("SELECT REGNO from GRCOMPANY WHERE ID=" & GRCompany_ID, "", "", "", SAFTypeLibNET.SAFRecordSetType.dynaset)
        regNo = GRCompany.Field("REGNO")
        ' A company without a registration code stops the export, since the code is the report's
        ' first element.
        If regNo = "" Then
            mCallback.MsgBox(1, SStr(msg_RegNo), MsgBoxSTYLE.Exclamation, "", "", 0)
            GoTo IEHND
        End If
        GRCompany = Nothing
        '************************************************

        'Write XML FILE.
        Dim wrRecXml As String
        Dim app As SAFCompNET.frmImpMessagesBase

        '*** Aruande pais ***
        wrRecXml = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & vbNewLine
        wrRecXml = wrRecXml & "<inf14>" & vbNewLine
        wrRecXml = wrRecXml & "<regKood>" & regNo & "</regKood>" & vbNewLine
        wrRecXml = wrRecXml & "<aasta>" & aasta & "</aasta>" & vbNewLine
        wrRecXml = wrRecXml & "<kvartal>" & kvartal & "</kvartal>" & vbNewLine
        ' The two total elements are written together, and only when at least one of them is
        ' positive.
        If WRExpenses > 0 Or workersCount > 0 Then
            wrRecXml = wrRecXml & "<c22200_kulud_kokku>" & WRExpenses & "</c22200_kulud_kokku>" & vbNewLine
            wrRecXml = wrRecXml & "<c22210_tootajate_arv>" & workersCount & "</c22210_tootajate_arv>" & vbNewLine
        End If

        With WRInf14Auto
            .FirstRec
            ' The list's opening tag is always written, even with no rows. Its closing tag is
            ' written at the start of the education block, so the blocks must stay in this order.
            wrRecXml = wrRecXml & "<inf14_auto_list>"
            Do Until .EOF
                wrRecXml = wrRecXml & vbNewLine & "<inf14_auto>" & vbNewLine
                wrRecXml = wrRecXml & "<c22000_kood>" & .Field("WRPerson.EREmployee.IdentityCode") & "</c22000_kood>" & vbNewLine
                wrRecXml = wrRecXml & "<c22010_nimi>" & EscapeXml(.Field("WRPerson.EREmployee.FirstName")) & " " & EscapeXml(.Field("WRPerson.EREmployee.Surname")) & "</c22010_nimi>" & vbNewLine
                ' The amount, month and vehicle elements appear only when the amount is nonzero
                ' and the month count is positive. Otherwise the row carries just the code and
                ' name.
                If .Field("AmountA") <> 0 And .Field("MonthCountA") > 0 Then
                    amount = .Field("AmountA")
                    amount = SAFServFunctions.Round(amount, 2)
                    ' The amount is rounded to two places and formatted with "0.00". The separator
                    ' that Vb6Format gives for 0 with mask "." is then replaced by a dot, so 12.5
                    ' is written as "12.50".
                    wrRecXml = wrRecXml & "<c22020_summa>" & Replace(Vb6Format(CStr(amount), "0.00"),Vb6Format(0,"."),".") & "</c22020_summa>" & vbNewLine
                    wrRecXml = wrRecXml & "<c22030_kuud>" & .Field("MonthCountA") & "</c22030_kuud>" & vbNewLine
                    wrRecXml = wrRecXml & "<c22040_regNr>" & EscapeXml(.Field("WRPersonAuto.RegNo")) & "</c22040_regNr>" & vbNewLine
                End If
                wrRecXml = wrRecXml & "</inf14_auto>"

                ' Errors in the progress update and in moving to the next record are ignored here,
                ' and the normal error handler is restored right after.
                On Error Resume Next
                WRListRowCount = WRListRowCount + 1
                ' Percent = WRListStep * (WRListRowCount - 1). After the increment the first row
                ' reads 25 * 2 = 50 when there are three rows.
                If Not mCallback.Notify(123, SAFTypeLibNET.enuSAFNotifies.Status, SStr(msg_Export) & Vb6Format(WRListStep * (WRListRowCount - 1), "###") & " %", Nothing) Then GoTo IEHND
                .NextRec
                On Error GoTo IHND
            Loop
        End With

        With WRInf14Education
            .FirstRec
            ' Closes the car list opened in the previous block, then opens the education list.
            wrRecXml = wrRecXml & vbNewLine & "</inf14_auto_list>"

            wrRecXml = wrRecXml & vbNewLine & "<inf14_koolitus_list>"
            Do Until .EOF
                wrRecXml = wrRecXml & vbNewLine & "<inf14_koolitus>" & vbNewLine
                wrRecXml = wrRecXml & "<c22100_kood>" & .Field("WRPerson.EREmployee.IdentityCode") & "</c22100_kood>" & vbNewLine
                wrRecXml = wrRecXml & "<c22110_nimi>" & EscapeXml(.Field("WRPerson.EREmployee.FirstName")) & " " & EscapeXml(.Field("WRPerson.EREmployee.Surname")) & "</c22110_nimi>" & vbNewLine
                ' Education amounts are formatted like car amounts but are not rounded first.
                amount = .Field("Amount")
                wrRecXml = wrRecXml & "<c22120_summa>" & Replace(Vb6Format(CStr(amount), "0.00"),Vb6Format(0,"."),".") & "</c22120_summa>" & vbNewLine
                wrRecXml = wrRecXml & "<c22130_kooli_kood>" & .Field("GRCompany.Regno") & "</c22130_kooli_kood>" & vbNewLine
                wrRecXml = wrRecXml & "<c22140_kooli_nimi>" & EscapeXml(.Field("GRCompany.Name")) & "</c22140_kooli_nimi>" & vbNewLine
                wrRecXml = wrRecXml & "<c22150_koolitus>" & EscapeXml(.Field("Description")) & "</c22150_koolitus>"
                wrRecXml = wrRecXml & "</inf14_koolitus>"

                On Error Resume Next
                WRListRowCount = WRListRowCount + 1
                If Not mCallback.Notify(123, SAFTypeLibNET.enuSAFNotifies.Status, SStr(msg_Export) & Vb6Format(WRListStep * (WRListRowCount - 1), "###") & " %", Nothing) Then GoTo IEHND
                .NextRec
                On Error GoTo IHND
            Loop
        End With

        With WRInf14Loan
            .FirstRec
            ' Closes the education list before the loan list is opened.
            wrRecXml = wrRecXml & vbNewLine & "</inf14_koolitus_list>"

            wrRecXml = wrRecXml & vbNewLine & "<inf14_laen_list>"
            Do Until .EOF
                wrRecXml = wrRecXml & vbNewLine & "<inf14_laen>" & vbNewLine
                wrRecXml = wrRecXml & "<c22300_laenu_saaja_regKood>" & EscapeXml(.Field("c22300_laenu_saaja_regKood")) & "</c22300_laenu_saaja_regKood>" & vbNewLine
                wrRecXml = wrRecXml & "<c22310_laenu_saaja_nimi>" & EscapeXml(.Field("c22310_laenu_saaja_nimi")) & "</c22310_laenu_saaja_nimi>" & vbNewLine
                wrRecXml = wrRecXml & "<c22320_laenu_liik>" & .Field("c22320_laenu_liik") & "</c22320_laenu_liik>" & vbNewLine
                ' CInt rounds to whole numbers and sends halves to the even number, so 2.5 becomes
                ' 2 and 3.5 becomes 4. A value outside the Integer range raises an error that goes
                ' to IHND.
                wrRecXml = wrRecXml & "<c22330_laenu_summa>" & CInt(.Field("c22330_laenu_summa")) & "</c22330_laenu_summa>" & vbNewLine
                wrRecXml = wrRecXml & "<c22340_tagastatud_summa>" & CInt(.Field("c22340_tagastatud_summa")) & "</c22340_tagastatud_summa>" & vbNewLine
                wrRecXml = wrRecXml & "<c22350_intress>" & CInt(.Field("c22350_intress")) & "</c22350_intress>" & vbNewLine
                wrRecXml = wrRecXml & "</inf14_laen>"

                On Error Resume Next
                WRListRowCount = WRListRowCount + 1
                If Not mCallback.Notify(123, SAFTypeLibNET.enuSAFNotifies.Status, SStr(msg_Export) & Vb6Format(WRListStep * (WRListRowCount - 1), "###") & " %", Nothing) Then GoTo IEHND
                .NextRec
                On Error GoTo IHND
            Loop
        End With
        wrRecXml = wrRecXml & vbNewLine & "</inf14_laen_list>"
        wrRecXml = wrRecXml & vbNewLine & "</inf14>"

        '*** Writing to file
        If wrRecXml <> "" AndAlso appErr = "" Then
            ' False overwrites any existing file. Encoding.UTF8 matches the encoding declared in
            ' the XML header.
            output = New System.IO.StreamWriter(me_FileName, False, System.Text.Encoding.UTF8)
            OutputWasOpen = True
            output.WriteLine(wrRecXml)
            mCallback.MsgBox(1, SStr(msg_ExSuccess), MsgBoxSTYLE.Information, "", "", 0)
        End If

' Shared exit for cancellations and normal completion, and it falls through into IHND. The stream
' is closed only if it was actually opened.
IEHND:
        On Error Resume Next
        If Not output Is Nothing Then
            If OutputWasOpen = True Then output.Close()
        End If
        OutputWasOpen = False
        'kirjutamine errorite listi ...
        If Trim(appErr) <> "" Then
            ' Accumulated messages are appended, with a timestamp, to the FileName argument plus
            ' ".err". That is beside the name as given, not the ".xml" path.
            output = New System.IO.StreamWriter(FileName & ".err", True)
            output.Write(vbNewLine & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & appErr)
            output.Close()
            If Not (mCallback Is Nothing) Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.Message, " ", Nothing)
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.Stop, "", Nothing)
                ' The collected messages are also shown in a modal dialog, which is disposed after
                ' it closes.
                app = New SAFCompNET.frmImpMessagesBase
                app.Messages = appErr
                app.ShowDialog()
                app.Dispose()
                app = Nothing
            End If
        End If

        ' On fall-through errMessage starts empty and Err.Number is 0 at IHND, so nothing is
        ' logged.
        Dim errMessage = ""
IHND:
        ' On Error clears Err, so the error is read first. GoTo -1 ends the handler, so that Resume
        ' Next also covers the log and the message below.
        If Err.Number <> 0 Then errMessage = SStr(msg_ExError) & vbNewLine & Err.Description
        On Error GoTo -1
        On Error Resume Next
        ' The stream may still be open if an error happened after it was created, so it is closed
        ' before the log is written.
        If OutputWasOpen Then
            output.Close()
            OutputWasOpen = False
        End If
        If errMessage <> "" Then
            ' Like the IEHND log, this appends to FileName plus ".err", adding the error
            ' description under a timestamp.
            output = New System.IO.StreamWriter(FileName & ".err", True)
            output.Write(vbNewLine & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & errMessage)
            output.Close()
            If Not (mCallback Is Nothing) Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.Message, " ", Nothing)
                mCallback.MsgBox(124, errMessage, MsgBoxSTYLE.Exclamation, "", "", 0)
            End If
        End If
        ' The return value is never assigned, so the result is Nothing. Clearing Err ensures no
        ' error state reaches the caller.
        Err.Clear()
    End Function

    ''' <summary>
    ''' Sets the "FileMask" parameter from strIFileMask. It returns False when no object is given,
    ''' because the Boolean default is left unchanged.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions

        Dim SAFFieldXmlTag As String = ""
        Dim SAFFieldExportToXml As String = ""
        me_SAFObject = SAFObject

        If me_SAFObject Is Nothing Then GoTo ISOHND

        SAFFieldXmlTag = me_SAFObject.SAFType

        ParamsValue(me_Properties, {"FileMask"}) = SStr(strIFileMask, SAFFieldExportToXml, SAFFieldExportToXml)
        ISAFImportExportNET_SetOptions = True
        me_SAFObject = Nothing

ISOHND:
    End Function

    ''' <summary>
    ''' LoadSAFStrings runs before the SStr lookups that fill the defaults: the file mask, "Normal"
    ''' mode and the "Ask" error response.
    ''' </summary>
    Sub New()
        LoadSAFStrings()
        'Initialise properties
        me_Properties = CreateParams()
        ParamsValue(me_Properties, {"FileMask"}) = SStr(strIFileMask, "", "")
        ParamsValue(me_Properties, {"Mode"}) = "Normal" ' Mode property
        ParamsValue(me_Properties, {"ErrResponse"}) = "Ask" ' ErrResponse property
    End Sub

    Private Sub InitTempFile()
        ' Only records the temp directory in TempPath. Nothing here creates a file.
        TempPath = SafServFunctions.GetSAFTempPath
    End Sub

    ''' <summary>
    ''' Builds tmpFilter from me_Selection. An array of 3, 5 and 9 gives "ID IN (3,5,9)", with Mid
    ''' dropping the leading comma. The number 7 gives "ID=7", any other value is used as the filter
    ''' text, and Nothing falls back to the object's own filter.
    ''' </summary>
    Private Sub SetFilter()
        Dim i As Integer, tmpSel As String = ""

        If Not IsNothing(me_Selection) Then
            If (IsArray(me_Selection)) Then
                For i = LBound(me_Selection) To UBound(me_Selection)
                    tmpSel = tmpSel & "," & me_Selection(i)
                Next
                tmpFilter = "ID IN (" & Mid(tmpSel, 2) & ")"
            Else
                If (IsNumeric(me_Selection)) Then
                    tmpFilter = "ID=" & me_Selection
                Else
                    tmpFilter = me_Selection
                End If
            End If
        Else
            tmpFilter = me_SAFObject.Filter
        End If
    End Sub

    Private Sub SetFileName()
        ' ".xml" is added only when the name contains a backslash and does not already end in .xml
        ' in any case. So "C:\out\rep" becomes "C:\out\rep.xml", while "rep" and blank names stay
        ' unchanged.
        If Trim(me_FileName) <> "" Then
            If InStr(me_FileName, "\") > 0 Then
                If UCase(Right(me_FileName, 4)) <> ".XML" Then me_FileName = me_FileName & ".xml"
            End If
        End If
    End Sub

    Private Function EscapeXml(ByVal tStr As String) As String
        On Error Resume Next

        ' "&" is replaced first so the entities produced by the later replacements are not escaped
        ' again: "a<b&c" becomes "a&lt;b&amp;c". Quotes are left as they are.
        EscapeXml = Replace(Replace(Replace(tStr, "&", "&amp;"), "<", "&lt;"), ">", "&gt;")
    End Function

    Public Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData
        ' Import always returns Nothing.
        Return Nothing
    End Function

    '*** Get values from external module
    Private Property Properties As ISAFParams Implements ISAFImportExportNET.Properties

        Get
            ' Returns the parameter set that the constructor and SetOptions fill.
            Return me_Properties
        End Get
        Set(ByVal Value As ISAFParams)
            me_Properties = Value
        End Set
    End Property

    ReadOnly Property ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask

        Get
            ' Always returns an empty mask.
            Return ""
        End Get
    End Property

    Public Property Mode As String Implements ISAFImportExportNET.Mode

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

End Class

Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Mellaria.SAF.SAFINF14Export
Imports Mellaria.SAF.SAFCompNET.frmImpMessagesBase
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Xunit

''' <summary>
''' Records every prompt and notice, so tests can check what the user would have seen; Answer and
''' NotifyResult set the user's replies beforehand.
''' </summary>
Public Class RecordingCallback
    Implements ISAFCallback
    ''' <summary>
    ''' Yes by default, so a question about overwriting an existing file lets the export go on.
    ''' </summary>
    Public Answer As MsgBoxResult = MsgBoxResult.Yes
    ''' <summary>
    ''' False asks the plug-in to cancel on the next notice.
    ''' </summary>
    Public NotifyResult As Boolean = True
    Public ReadOnly Prompts As New List(Of String)
    Public ReadOnly Notes As New List(Of String)

    Public Function MsgBox(ByVal ID As Integer, ByVal Prompt As String, ByVal Style As MsgBoxSTYLE, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As MsgBoxResult Implements ISAFCallback.MsgBox
        Prompts.Add(Prompt)
        Return Answer
    End Function

    Public Function Notify(ByVal ID As Integer, ByVal Kind As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) As Boolean Implements ISAFCallback.Notify
        ' Stored as "Kind:Text", for example "Status:Exporting data... 50 %"; a notice with no
        ' text gives "Start:".
        Notes.Add(Kind.ToString() & ":" & Text)
        Return NotifyResult
    End Function
End Class

''' <summary>
''' xUnit creates a new instance for each test, so each test starts from fresh tables, a fresh
''' folder and a new callback.
''' </summary>
Public Class INF14ExpTests
    Implements IDisposable

    Private ReadOnly data As New DataSet
    Private ReadOnly callback As New RecordingCallback
    ''' <summary>
    ''' A new GUID folder for each instance keeps tests from finding each other's output or .err
    ''' files.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    ''' <summary>
    ''' Not ReadOnly, because one test points it into a folder that does not exist.
    ''' </summary>
    Private fileName As String = Path.Combine(folder, "inf14.xml")

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' User 1's option GRCompany = "7" leads to the GRCOMPANY row with ID 7, whose REGNO is
        ' written as regKood.
        Rows("SAFOptions", "UserID,Section,Key,Value", 1, "Owner", "GRCompany", "7")
        Rows("GRCOMPANY", "ID,REGNO", 7, "12345678")
        ' Only declaration 1 is exported, ending 31 May 2024 and so quarter 2; the rows tagged
        ' IDWPINF14 = 2 must not appear in the output.
        Rows("WPINF14", "ID,BeginDate,EndDate,c22200_kulud_kokku,c22210_tootajate_arv",
             1, #4/1/2024#, #5/31/2024#, 1500, 3,
             2, #4/1/2024#, #6/30/2024#, 900, 2)
        Rows("WPINF14Row", "IDWPINF14,WRPerson.EREmployee.IdentityCode,WRPerson.EREmployee.FirstName,WRPerson.EREmployee.Surname,AmountA,MonthCountA,WRPersonAuto.RegNo",
             1, "38001010014", "Jaan", "Tamm", 245.5, 3, "123ABC",
             2, "48502020025", "Mari", "Kask", 100.0, 2, "456DEF")
        ' The school name holds & and angle brackets, so the expected output checks that they are
        ' escaped.
        Rows("WPInf14Education", "IDWPINF14,WRPerson.EREmployee.IdentityCode,WRPerson.EREmployee.FirstName,WRPerson.EREmployee.Surname,Amount,GRCompany.Regno,GRCompany.Name,Description",
             1, "48502020025", "Mari", "Kask", 80.25, "70001234", "Kool & <Co>", "Kursus",
             2, "38001010014", "Jaan", "Tamm", 10.0, "70001234", "Kool", "Muu")
        ' The expected output shows 2.5, 3.5 and 75.6 as 2, 4 and 76: whole numbers, with each
        ' half going to the even neighbour.
        Rows("WPInf14Loan", "IDWPINF14,c22300_laenu_saaja_regKood,c22310_laenu_saaja_nimi,c22320_laenu_liik,c22330_laenu_summa,c22340_tagastatud_summa,c22350_intress",
             1, "38001010014", "Jaan Tamm", 1, 2.5, 3.5, 75.6,
             2, "48502020025", "Mari Kask", 2, 2000.0, 0.0, 10.0)
    End Sub

    ''' <summary>
    ''' SAFLang is shared, so it is reset to keep one test's Estonian or Russian setting from
    ''' leaking into the next; the recursive delete also removes any .err file.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SAFServFunctions.SAFLang = languages.langEng
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>Adds rows to a table, its columns typed by the first row's values.</summary>
    Private Sub Rows(ByVal name As String, ByVal columns As String, ByVal ParamArray values() As Object)
        Dim names() As String = columns.Split(","c)
        Dim table As DataTable = data.Tables.Add(name)
        For i As Integer = 0 To names.Length - 1
            ' Each column takes the type of its first value: 245.5 makes a Double column and "7" a
            ' String column, so later values must convert to those types.
            table.Columns.Add(names(i), values(i).GetType())
        Next
        ' The values run row after row: WPINF14 has 5 columns and 10 values, so r takes 0 and 5
        ' and gives two rows.
        For r As Integer = 0 To values.Length - 1 Step names.Length
            table.Rows.Add(values.Skip(r).Take(names.Length).ToArray())
        Next
    End Sub

    Private Function Declaration(ByVal id As Integer) As ISAFObject
        ' Each call makes a new connection over the same DataSet, so changes made by
        ' SetDeclaration are seen; the filter has the same form Program uses.
        Return New SAFDataSetConnect(data, 1).Parent.InitObject("WPINF14", "", "ID=" & id, "", SAFRecordSetType.dynaset)
    End Function

    ''' <summary>Exports declaration 1 as the host does; gives the file written, or Nothing.</summary>
    Private Function Export() As String
        Dim plugin As ISAFImportExportNET = New INF14Exp
        plugin.Callback = callback
        ' SetOptions is not called first here, so the export must work from ExportData alone.
        plugin.ExportData(Declaration(1), 1, fileName)
        ' Nothing means no file was written, which is how tests detect an aborted export; when a
        ' file already existed, its unchanged text comes back.
        Return If(File.Exists(fileName), File.ReadAllText(fileName), Nothing)
    End Function

    Private Sub SetDeclaration(ByVal column As String, ByVal value As Object)
        ' Row 0 is declaration 1, the one Export writes.
        data.Tables("WPINF14").Rows(0)(column) = value
    End Sub

    <Fact>
    Public Sub CreatingGivesTheSaveDialogProperties()
        Dim plugin As ISAFImportExportNET = New INF14Exp
        Assert.Equal("INF14 export file (*.xml)|*.xml", ParamsValue(plugin.Properties, {"FileMask"}))
        Assert.Equal("Normal", ParamsValue(plugin.Properties, {"Mode"}))
        Assert.Equal("Ask", ParamsValue(plugin.Properties, {"ErrResponse"}))
        ' A plug-in created after the switch gives the Estonian mask; Dispose restores English.
        SAFServFunctions.SAFLang = languages.langEst
        plugin = New INF14Exp
        Assert.Equal("INF14 andmevahetusfail (*.xml)|*.xml", ParamsValue(plugin.Properties, {"FileMask"}))
    End Sub

    <Fact>
    Public Sub SetOptionsSetsTheFileMaskForADeclarationOnly()
        Dim plugin As ISAFImportExportNET = New INF14Exp
        ' The mask is blanked first, so the next check shows that a failed SetOptions leaves it
        ' untouched.
        ParamsValue(plugin.Properties, {"FileMask"}) = ""
        Assert.False(plugin.SetOptions(Nothing, Nothing))
        Assert.Equal("", ParamsValue(plugin.Properties, {"FileMask"}))
        Assert.True(plugin.SetOptions(Declaration(1), 1))
        Assert.Equal("INF14 export file (*.xml)|*.xml", ParamsValue(plugin.Properties, {"FileMask"}))
    End Sub

    <Fact>
    Public Sub ExportWritesTheDeclarationWithItsRowsOnly()
        Dim expected As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>
<inf14>
<regKood>12345678</regKood>
<aasta>2024</aasta>
<kvartal>2</kvartal>
<c22200_kulud_kokku>1500</c22200_kulud_kokku>
<c22210_tootajate_arv>3</c22210_tootajate_arv>
<inf14_auto_list>
<inf14_auto>
<c22000_kood>38001010014</c22000_kood>
<c22010_nimi>Jaan Tamm</c22010_nimi>
<c22020_summa>245.50</c22020_summa>
<c22030_kuud>3</c22030_kuud>
<c22040_regNr>123ABC</c22040_regNr>
</inf14_auto>
</inf14_auto_list>
<inf14_koolitus_list>
<inf14_koolitus>
<c22100_kood>48502020025</c22100_kood>
<c22110_nimi>Mari Kask</c22110_nimi>
<c22120_summa>80.25</c22120_summa>
<c22130_kooli_kood>70001234</c22130_kooli_kood>
<c22140_kooli_nimi>Kool &amp; &lt;Co&gt;</c22140_kooli_nimi>
<c22150_koolitus>Kursus</c22150_koolitus></inf14_koolitus>
</inf14_koolitus_list>
<inf14_laen_list>
<inf14_laen>
<c22300_laenu_saaja_regKood>38001010014</c22300_laenu_saaja_regKood>
<c22310_laenu_saaja_nimi>Jaan Tamm</c22310_laenu_saaja_nimi>
<c22320_laenu_liik>1</c22320_laenu_liik>
<c22330_laenu_summa>2</c22330_laenu_summa>
<c22340_tagastatud_summa>4</c22340_tagastatud_summa>
<c22350_intress>76</c22350_intress>
</inf14_laen>
</inf14_laen_list>
</inf14>"
        ' The literal's line ends are made into the platform's newline, whatever the source file
        ' uses; the written file also ends with one.
        Assert.Equal(expected.Replace(vbCrLf, vbLf).Replace(vbLf, vbNewLine) & Environment.NewLine, Export())
        Assert.Equal({"Start:", "Status:", "Status:Exporting data... 50 %", "Status:Exporting data... 75 %", "Status:Exporting data... 100 %"}, callback.Notes)
        Assert.Equal({"Data exported successfully"}, callback.Prompts)
    End Sub

    <Theory>
    <InlineData(3, "1")>
    <InlineData(4, "2")>
    <InlineData(9, "3")>
    <InlineData(10, "4")>
    Public Sub TheQuarterComesFromTheEndMonth(ByVal month As Integer, ByVal quarter As String)
        ' The begin date moves to January, so both dates stay in one year while the end month
        ' crosses each quarter boundary: 3 gives 1, 4 gives 2, 9 gives 3, 10 gives 4.
        SetDeclaration("BeginDate", #1/1/2024#)
        SetDeclaration("EndDate", New Date(2024, month, 1))
        Assert.Contains("<kvartal>" & quarter & "</kvartal>", Export())
    End Sub

    <Fact>
    Public Sub TheTotalsAreWrittenWhenEitherIsPositiveAndRowsMayBeNone()
        ' With no rows at all, the lists are still written as empty elements, as the car list
        ' shows.
        For Each table As String In {"WPINF14Row", "WPInf14Education", "WPInf14Loan"}
            data.Tables(table).Rows.Clear()
        Next
        ' A zero cost total is still written while the worker count is 3.
        SetDeclaration("c22200_kulud_kokku", 0)
        Dim xml As String = Export()
        Assert.Contains("<c22200_kulud_kokku>0</c22200_kulud_kokku>" & vbNewLine & "<c22210_tootajate_arv>3</c22210_tootajate_arv>" & vbNewLine & "<inf14_auto_list>" & vbNewLine & "</inf14_auto_list>", xml)
        SetDeclaration("c22210_tootajate_arv", 0)
        ' The first export left a file, and Export would return its text; deleting it shows that
        ' nothing is written once both totals are 0.
        File.Delete(fileName)
        Assert.Null(Export())
        Assert.Equal("Report has no data.", callback.Prompts.Last())
    End Sub

    <Theory>
    <InlineData(12.5, 0)>
    <InlineData(0, 3)>
    Public Sub TheCarAmountIsWrittenOnlyWhenAmountAndMonthsQualify(ByVal amount As Double, ByVal months As Integer)
        ' Either the amount or the month count is zero, so the row keeps only its code and name,
        ' with no amount, months or registration number.
        data.Tables("WPINF14Row").Rows(0)("AmountA") = amount
        data.Tables("WPINF14Row").Rows(0)("MonthCountA") = months
        Assert.Contains("<c22010_nimi>Jaan Tamm</c22010_nimi>" & vbNewLine & "</inf14_auto>", Export())
    End Sub

    <Fact>
    Public Sub AmountsCarryAPeriodInACommaCulture()
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' et-EE uses a comma as the decimal separator, yet the file must keep the period; Finally
        ' restores the thread's culture for the tests that follow.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("et-EE")
        Try
            Dim xml As String = Export()
            Assert.Contains("<c22020_summa>245.50</c22020_summa>", xml)
            Assert.Contains("<c22120_summa>80.25</c22120_summa>", xml)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Theory>
    <InlineData("SAFOptions", "Value", "")>
    <InlineData("WPInf14Loan", "c22330_laenu_summa", 3000000000.0)>
    Public Sub AnErrorStopsTheExportWithTheErrorShownAndLogged(ByVal table As String, ByVal column As String, ByVal value As Object)
        ' Both cases must raise an error inside the export: an empty option value, and a loan
        ' amount larger than the largest Integer, 2147483647.
        data.Tables(table).Rows(0)(column) = value
        Assert.Null(Export())
        ' The single prompt is the fixed message, a line break and the details; the .err file next
        ' to the output ends with that same text.
        Assert.Matches("^Export error - aborted. File can be already opened.\r\n.+$", callback.Prompts.Single())
        Assert.EndsWith(callback.Prompts.Single(), File.ReadAllText(fileName & ".err"))
    End Sub

    <Fact>
    Public Sub AFileThatCannotBeOpenedIsShownAndNotThrown()
        ' The folder named missing is never created, so opening the output fails; this is reported
        ' through a prompt, not thrown.
        fileName = Path.Combine(folder, "missing", "inf14.xml")
        Assert.Null(Export())
        Assert.StartsWith("Export error - aborted.", callback.Prompts.Single())
    End Sub

    <Fact>
    Public Sub DatesInTwoYearsStopTheExport()
        ' The period now runs from 2023 into 2024, which stops the export before any file is
        ' written.
        SetDeclaration("BeginDate", #12/1/2023#)
        Assert.Null(Export())
        Assert.Equal({"First and last date must be in the same year"}, callback.Prompts)
    End Sub

    <Fact>
    Public Sub AYearBefore2006StopsTheExport()
        SetDeclaration("BeginDate", #1/1/2005#)
        SetDeclaration("EndDate", #3/31/2005#)
        Assert.Null(Export())
        Assert.Equal({"Yearnumber must be 2006 or greater"}, callback.Prompts)
    End Sub

    <Fact>
    Public Sub AnEmptyRegisterCodeStopsTheExport()
        data.Tables("GRCOMPANY").Rows(0)("REGNO") = ""
        Assert.Null(Export())
        Assert.Equal({"Own company register code is missing."}, callback.Prompts)
    End Sub

    <Fact>
    Public Sub NoToOverwriteKeepsTheOldFile()
        ' Together with the No answer, the existing file must keep its text "old".
        File.WriteAllText(fileName, "old")
        callback.Answer = MsgBoxResult.No
        Assert.Equal("old", Export())
        Assert.Equal({"File already exists. Overwrite?"}, callback.Prompts)
    End Sub

    <Fact>
    Public Sub FalseFromNotifyCancelsTheExport()
        ' Cancelling gives no file and no prompt at all, neither success nor error.
        callback.NotifyResult = False
        Assert.Null(Export())
        Assert.Empty(callback.Prompts)
    End Sub

    <Fact>
    Public Sub ImportIsNotOffered()
        Dim plugin As ISAFImportExportNET = New INF14Exp
        Assert.Null(plugin.ImportData(New SAFDataSetConnect(data, 1), fileName))
        Assert.Equal("", plugin.ImportFileMask)
    End Sub

    <Fact>
    Public Sub RussianOtherLanguagesAndUnknownIDsFallBack()
        Dim plugin As New INF14Exp ' loads the string table, as the host's creating it does
        ' Russian text falls back to English, as does a language value of 5 that the enum does not
        ' define; str_First and str_Last give "".
        SAFServFunctions.SAFLang = languages.langRus
        Assert.Equal("Data exported successfully", UIStrings.SStr(safStrings.msg_ExSuccess))
        SAFServFunctions.SAFLang = CType(5, languages)
        Assert.Equal("Data exported successfully", UIStrings.SStr(safStrings.msg_ExSuccess))
        Assert.Equal("", UIStrings.SStr(safStrings.str_First))
        Assert.Equal("", UIStrings.SStr(safStrings.str_Last))
    End Sub

    <Fact>
    Public Sub EachPercentSTakesTheNextParameter()
        Dim plugin As New INF14Exp ' loads the string table, as the host's creating it does
        ' With no parameters the %s markers stay in the text; with one, the first takes "_X" and
        ' the second is dropped.
        Assert.Equal("INF14 export file (*%s.xml)|*%s.xml", UIStrings.SStr(safStrings.strIFileMask))
        Assert.Equal("INF14 export file (*_X.xml)|*.xml", UIStrings.SStr(safStrings.strIFileMask, "_X"))
        ' With "" and "!", the message is followed by "!".
        Assert.Equal("Report has no data.!", UIStrings.SStr(safStrings.msg_DontExist, "", "!"))
    End Sub
End Class

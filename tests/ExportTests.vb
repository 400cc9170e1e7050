Imports System.IO
Imports System.Xml
Imports Xunit

Public Class ExportTests
    ''' <summary>
    ''' Makes an empty folder with a random name under the temp path, so each test and each run
    ''' writes files that cannot meet those of an earlier run.
    ''' </summary>
    Private Shared Function NeuerOrdner() As String
        NeuerOrdner = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(NeuerOrdner)
    End Function

    ' Runs the built program as a user does: its own process, its own SEExportSetUp.xml beside it.
    <Fact>
    Public Sub ExportNamesFileFromPlaceholdersAndProperties()
        Dim strProgramm As String = NeuerOrdner()
        Dim strZeichnung As String = NeuerOrdner()
        Dim strQuelle As String = AppDomain.CurrentDomain.BaseDirectory

        ' Only the program and the stub library are copied out of the test's build folder, so the
        ' run sees no other settings file than the one written next.
        For Each strDatei As String In {"SEExport.exe", "SEExport.Stubs.dll"}
            File.Copy(Path.Combine(strQuelle, strDatei), Path.Combine(strProgramm, strDatei))
        Next
        ' %{Dateipfad} and %{filename} are expected to come from the drawing's folder and name,
        ' %{Nummer} and %{Title} from its properties; sheet="1" is expected to reach the save as
        ' global parameter 172.
        File.WriteAllText(Path.Combine(strProgramm, "SEExportSetUp.xml"),
            "<SEExportSetUp><output folder=""%{Dateipfad}\%{Nummer}"" file=""%{filename}_%{Title}"" />" &
            "<options sheet=""1"" /></SEExportSetUp>")
        ' The two sections give two property sets with Title in the first and Nummer in the
        ' second, so the expected name Welle_Antrieb in folder 4711 needs properties from both.
        File.WriteAllText(Path.Combine(strZeichnung, "Welle.dft"), "[SummaryInformation]" & vbLf & "Title=Antrieb" & vbLf & "[Custom]" & vbLf & "Nummer=4711" & vbLf)

        Dim objStart As New ProcessStartInfo("mono", """" & Path.Combine(strProgramm, "SEExport.exe") & """")
        objStart.UseShellExecute = False
        objStart.RedirectStandardOutput = True
        ' MONO_IOMAP=all lets Mono map the backslash paths the program builds onto this file
        ' system.
        objStart.EnvironmentVariables("MONO_IOMAP") = "all"
        objStart.EnvironmentVariables("SE_ACTIVE_DOCUMENT") = Path.Combine(strZeichnung, "Welle.dft")
        Dim objProzess As Process = Process.Start(objStart)
        ' All output is read before waiting, so a full output pipe cannot hold up the child; the
        ' wait then allows up to 60 seconds.
        Dim strAusgabe As String = objProzess.StandardOutput.ReadToEnd()
        Assert.True(objProzess.WaitForExit(60000))

        Dim strPdf As String = Path.Combine(strZeichnung, "4711", "Welle_Antrieb.pdf")
        ' The program's output serves as the failure message, so a missing file shows what the
        ' program reported.
        Assert.True(File.Exists(strPdf), strAusgabe)
        Assert.Contains("SetGlobalParameter 172 = 1", File.ReadAllText(strPdf))
        Assert.Contains("Datei gespeichert um: ", strAusgabe)
        ' The reported path keeps the backslashes the program joins with, although the file itself
        ' was found through Path.Combine.
        Assert.Contains("unter: " & strZeichnung & "\4711\Welle_Antrieb.pdf", strAusgabe)
    End Sub

    ' In-process: the connection and property rules that the export rests on, without End.
    <Fact>
    Public Sub SolidEdgeTestAndTauscheFelder()
        Dim strZeichnung As String = Path.Combine(NeuerOrdner(), "Welle.dft")
        File.WriteAllText(strZeichnung, "[A]" & vbLf & "Title=Antrieb" & vbLf & "[B]" & vbLf & "Nummer=47=11" & vbLf)

        ' With no document named, ActiveDocument throws and SolidEdgeTest gives False instead of
        ' passing the exception on.
        Environment.SetEnvironmentVariable("SE_ACTIVE_DOCUMENT", Nothing)
        Assert.False(SolidEdgeTest())

        ' The .par file does not exist: the document then has no property sets, and the
        ' environment comes from the extension alone, lower-cased by SolidEdgeTest.
        Environment.SetEnvironmentVariable("SE_ACTIVE_DOCUMENT", Path.ChangeExtension(strZeichnung, ".par"))
        Assert.True(SolidEdgeTest())
        Assert.Equal("part", strSEType)

        Environment.SetEnvironmentVariable("SE_ACTIVE_DOCUMENT", strZeichnung)
        Assert.True(SolidEdgeTest())
        Assert.Equal("detail", strSEType)
        ' Every property of every set, matched case-sensitively; the value may hold "=".
        Assert.Equal("47=11_Antrieb_%title", New Global.SEExport.SEExport().TauscheFelder("%{Nummer}_%{Title}_%title"))
    End Sub

    <Fact>
    Public Sub LeseAttributeGivesEmptyAndZeroWhereMissing()
        Dim objXML As New XmlDocument
        objXML.LoadXml("<output typ=""dxf"" message=""1"" />")

        Assert.Equal("dxf", LeseAttribute(objXML.DocumentElement, "typ"))
        Assert.Equal("", LeseAttribute(objXML.DocumentElement, "folder"))
        Assert.Equal(1, LeseAttributeInt(objXML.DocumentElement, "message"))
        ' auto is absent, so LeseAttribute gives "" and Val("") is 0.
        Assert.Equal(0, LeseAttributeInt(objXML.DocumentElement, "auto"))
    End Sub
End Class

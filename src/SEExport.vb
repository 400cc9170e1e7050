' Exports the active Solid Edge draft to a file as soon as the form loads, then ends the process.
' The load handler checks the Solid Edge connection and the document type. LadeXML then reads the
' target folder, file pattern, format and PDF or image options from an XML file next to the
' executable. ErzeugeName expands placeholders into a full path without extension, and Schreibe
' writes the file. The steps share state only through the public fields, so they must run in this
' order: ErzeugeName needs sFolder and sFile from LadeXML, and Schreibe needs strDatei. Every
' failure shows a message box and stops the program with End.
Option Explicit On
Imports System.Windows.Forms
Imports System.Xml

Public Class SEExport
    ''' <summary>
    ''' Hold the loaded settings document and the node that LadeXML is currently reading attributes
    ''' from.
    ''' </summary>
    Public objXML As XmlDocument
    Public oNodes As XmlNodeList
    Public oNode As XmlNode
    Public sXML As String
    Public sNodes As String

    ''' <summary>
    ''' Filled by LadeXML and ErzeugeName. strDatei is the output path without extension, and
    ''' strAusgabe is the same path with the extension added.
    ''' </summary>
    Public sFolder As String
    Public sFile As String
    Public strDatei As String
    Public strName As String
    Public strAusgabe As String
    Public strProp As String
    Public strIni As String
    Public strTyp As String
    Public iArt As Integer
    Public iLog As Integer
    Public iAuto As Integer
    Public iEnde As Integer
    Public iOut As Integer
    Public iStat As Integer
    Public iSheet As Integer
    Public bIndividual As Boolean
    Public bBlack As Boolean
    Public bWater As Boolean
    Public bRot As Boolean
    Public bTrans As Boolean
    Public bMessage As Boolean
    Public iwidth As Integer
    Public iheight As Integer
    Public ires As Integer
    Public iqual As Integer

    Private Sub SEExport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If SolidEdgeTest() Then
            ' Only documents reported as "detail", which are drafts, are exported; any other
            ' document type ends the program here.
            If strSEType <> "detail" Then
                MessageBox.Show("ACHTUNG: aktuelles Dokument" & vbCrLf & objSEdoc.name & vbCrLf & "ist KEIN Draft Dokument!", "FEHLER", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End
            End If
        Else
            MessageBox.Show("Fehler bei Verbindung zu Solid Edge", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End
        End If

        LadeXML()
        ErzeugeName()

        Schreibe()

        ' The finish time and full output path appear in the Solid Edge status bar before the
        ' program ends.
        objApp.StatusBar = vbCrLf & "Datei gespeichert um: " & Now & vbCrLf & "unter: " & strAusgabe

        End
    End Sub

    Private Sub LadeXML()
        objXML = New XmlDocument
        sXML = Application.StartupPath & "\SEExportSetUp.xml"

        ' A load failure only shows a message. The document then stays empty, so every
        ' SelectSingleNode below returns Nothing and the settings keep their unset values, except
        ' the image size, which falls back to the defaults.
        Try
            objXML.Load(sXML)
        Catch ex As Exception
            MessageBox.Show("Fehler beim Laden der Einstellungsdatei!" & vbCrLf & vbCrLf & sXML, "Fehler",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        oNode = objXML.SelectSingleNode("/SEExportSetUp/output")
        If Not oNode Is Nothing Then
            sFolder = LeseAttribute(oNode, "folder")
            sFile = LeseAttribute(oNode, "file")
            strTyp = LeseAttribute(oNode, "typ")
            iAuto = LeseAttributeInt(oNode, "auto")
            ' CBool turns any non-zero attribute value into True, so message="1" enables the
            ' success box in Schreibe.
            bMessage = CBool(LeseAttributeInt(oNode, "message"))
        End If

        oNode = objXML.SelectSingleNode("/SEExportSetUp/image")
        If Not oNode Is Nothing Then
            iwidth = LeseAttributeInt(oNode, "width")
            iheight = LeseAttributeInt(oNode, "height")
            ires = LeseAttributeInt(oNode, "res")
            iqual = LeseAttributeInt(oNode, "qual")
        Else
            ' Defaults of 9 by 6 at 200 give an image of 1800 by 1200 pixels in Schreibe.
            iwidth = 9
            iheight = 6
            ires = 200
            iqual = 2
        End If

        oNode = objXML.SelectSingleNode("/SEExportSetUp/options")
        If Not oNode Is Nothing Then
            iSheet = LeseAttributeInt(oNode, "sheet")
            bIndividual = CBool(LeseAttributeInt(oNode, "ind"))
            bBlack = CBool(LeseAttributeInt(oNode, "black"))
            bWater = CBool(LeseAttributeInt(oNode, "water"))
            bRot = CBool(LeseAttributeInt(oNode, "rot"))
            bTrans = CBool(LeseAttributeInt(oNode, "trans"))

            ' The stored rot flag is inverted, so rot="1" leaves bRot False. Without an options
            ' node bRot stays False and is not inverted.
            If bRot Then
                bRot = False
            Else
                bRot = True
            End If
        End If
    End Sub

    Private Sub ErzeugeName()
        Dim strInput As String = Nothing

        ' An unsaved draft has an empty path, and both the folder and the name are derived from
        ' it, so the program stops.
        If objDftDoc.Path = "" Then
            MessageBox.Show("Fehler - Datei noch NICHT gespeichert!", Application.ProductName,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If

        ' An empty folder setting means the draft's own folder. Otherwise both the German and the
        ' English placeholder are accepted, and any remaining %{...} fields become document
        ' property values.
        If sFolder = "" Then
            sFolder = objDftDoc.Path
        Else
            sFolder = Replace(sFolder, "%{Dateipfad}", objDftDoc.Path)
            sFolder = Replace(sFolder, "%{folderpath}", objDftDoc.Path)

            sFolder = TauscheFelder(sFolder)
        End If

        ' The trailing backslash is needed because strDatei is built by plain concatenation of
        ' folder and file.
        If Not sFolder.EndsWith("\") Then
            sFolder += "\"
        End If

        If My.Computer.FileSystem.DirectoryExists(sFolder) = False Then
            Try
                My.Computer.FileSystem.CreateDirectory(sFolder)
            Catch ex As Exception
                MessageBox.Show("Fehler - Verzeichnis kann  NICHT erzeugt werden!" & vbCrLf & vbCrLf & sFolder,
                                Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try
        End If

        If sFile = "" Then
            ' VB Replace compares case-sensitively by default and removes ".dft" wherever it
            ' occurs, so "Plate.dft" becomes "Plate".
            sFile = Replace(objDftDoc.Name, ".dft", "")
        Else
            sFile = Replace(sFile, "%{Dateiname}", Replace(objDftDoc.Name, ".dft", ""))
            sFile = Replace(sFile, "%{filename}", Replace(objDftDoc.Name, ".dft", ""))

            'Datum
            strInput = Now.ToString("yyyyMMdd")

            ' The date is inserted as eight digits, year, month and day with no separators.
            sFile = Replace(sFile, "%{Datum}", strInput)
            sFile = Replace(sFile, "%{date}", strInput)

            'Zeit
            strInput = Now.ToString("HHmmss")

            ' The time is six digits in 24-hour form, so two exports in the same second produce
            ' the same name.
            sFile = Replace(sFile, "%{Zeit}", strInput)
            sFile = Replace(sFile, "%{time}", strInput)

            ' This runs after the built-in placeholders, so only property names should remain for
            ' TauscheFelder to resolve.
            sFile = TauscheFelder(sFile)
        End If

        strDatei = sFolder & sFile
    End Sub

    ''' <summary>
    ''' Writes strDatei with the extension typ, pdf where typ is empty. pdf gets the options as the
    ''' draft's PDF settings, jpg, tif and bmp go through the sheet window, anything else is a copy
    ''' that Solid Edge writes by the extension.
    ''' </summary>
    Private Sub Schreibe()
        If strTyp = "" Then
            strTyp = "pdf"
        End If

        strAusgabe = strDatei & "." & strTyp

        Try
            ' LCase only affects which branch is chosen; the file is still written with strTyp in
            ' its original case.
            Select Case LCase(strTyp)
                Case "pdf"
                    ' The PDF options are set as application-wide global parameters before
                    ' SaveCopyAs, because the save reads them from the application rather than
                    ' from the document.
                    objApp.SetGlobalParameter(seApplicationGlobalDraftSaveAsPDFSheetOptions, iSheet)
                    objApp.SetGlobalParameter(seApplicationGlobalDraftSaveAsPDFUseIndividualSheetSizes, bIndividual)
                    objApp.SetGlobalParameter(seApplicationGlobalDraftSaveAsPDFSaveAllColorsBlack, bBlack)
                    objApp.SetGlobalParameter(seApplicationGlobalDraftSaveAsPDFTransparentDVBackgrounds, bTrans)
                    objApp.SetGlobalParameter(seApplicationGlobalDraftSaveAsPDFPrintQualityDPI, ires)
                    objDftDoc.SaveCopyAs(strAusgabe)
                Case "jpg", "tif", "bmp"
                    ' Pixel size is the configured size times ires, for example 9*200 = 1800 by
                    ' 6*200 = 1200. The image is taken from the active window.
                    objApp.ActiveWindow.SaveAsImage(strAusgabe, iwidth * ires, iheight * ires, ires, 24, iqual, False)    '24 Bit Farbtiefe
                Case Else
                    objDftDoc.SaveCopyAs(strAusgabe)
            End Select
        Catch ex As Exception
            MessageBox.Show("Fehler - Datei kann NICHT gespeichert werden!" & vbCrLf & vbCrLf & strAusgabe & vbCrLf & vbCrLf & ex.Message,
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

        ' The confirmation box appears only when the message attribute was non-zero.
        If bMessage Then
            MessageBox.Show("Datei gespeichert unter:" & vbCrLf & vbCrLf & strAusgabe, Application.ProductName,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Replaces each %{Name} with the value of the matching property from every property set, with
    ''' both loops 1-based. If any "%{" remains afterwards, the text up to the next "}" is reported
    ''' as a missing property and the program ends. For example, "%{Projekt}_A" with no property
    ''' Projekt reports "Projekt". Only the first unresolved field is named.
    ''' </summary>
    Public Function TauscheFelder(strInput As String) As String
        Dim strCode As String
        Dim iPropSet As Integer
        Dim iProp As Integer
        Dim strScan() As String
        Dim strTemp() As String

        'Eigenschaften aus allen Themen
        For iPropSet = 1 To objPropSets.Count
            For iProp = 1 To objPropSets.Item(iPropSet).Count
                strCode = "%{" & objPropSets.Item(iPropSet).Item(iProp).Name & "}"

                strInput = Replace(strInput, strCode, objPropSets.Item(iPropSet).Item(iProp).Value)
            Next
        Next

        ' UBound greater than 0 means at least one "%{" is left after all properties have been
        ' substituted.
        strScan = Split(strInput, "%{", , vbTextCompare)
        If UBound(strScan) > 0 Then
            strTemp = Split(strScan(1), "}")
            MessageBox.Show("Eigenschaft" & vbCrLf & vbCrLf & strTemp(0) & vbCrLf & vbCrLf & "NICHT in Datei vorhanden!" & vbCrLf & vbCrLf & Application.ProductName,
                        "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If

        Return strInput
    End Function
End Class

Option Explicit On
Imports System.Xml

Module SE_System
    Public objApp As Object
    Public objSEdoc As Object
    Public objDftDoc As Object
    Public objPropSets As Object
    Public strSEType As String

    'Solid Edge: seApplicationGlobalDraftSaveAsPDF...
    Public Const seApplicationGlobalDraftSaveAsPDFSaveAllColorsBlack = 168
    Public Const seApplicationGlobalDraftSaveAsPDFTransparentDVBackgrounds = 170
    Public Const seApplicationGlobalDraftSaveAsPDFPrintQualityDPI = 171
    Public Const seApplicationGlobalDraftSaveAsPDFSheetOptions = 172
    Public Const seApplicationGlobalDraftSaveAsPDFUseIndividualSheetSizes = 174

    ''' <summary>
    ''' Connects to Solid Edge and takes its active document. strSEType is the active environment
    ''' in lower case, "detail" in a draft. False when there is no Solid Edge or no open document.
    ''' </summary>
    Function SolidEdgeTest() As Boolean
        SolidEdgeTest = False
        Try
            objApp = CreateObject("SolidEdge.Application")
            objSEdoc = objApp.ActiveDocument
            strSEType = LCase(objApp.ActiveEnvironment)
            objDftDoc = objSEdoc
            objPropSets = objDftDoc.Properties

            SolidEdgeTest = True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' The attribute's value, "" where the node has no such attribute.
    ''' </summary>
    Function LeseAttribute(ByVal oNode As XmlNode, ByVal sName As String) As String
        LeseAttribute = ""
        If Not oNode.Attributes(sName) Is Nothing Then
            LeseAttribute = oNode.Attributes(sName).Value
        End If
    End Function

    ''' <summary>
    ''' The attribute's number, 0 where the attribute is missing.
    ''' </summary>
    Function LeseAttributeInt(ByVal oNode As XmlNode, ByVal sName As String) As Integer
        LeseAttributeInt = CInt(Val(LeseAttribute(oNode, sName)))
    End Function
End Module

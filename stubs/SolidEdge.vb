' Stand-in for Solid Edge, the CAD system that SEExport automates. It is no CAD system: it holds
' only the members that SEExport calls. The open document is the file named by the environment
' variable SE_ACTIVE_DOCUMENT; its [section] lines are property sets, its name=value lines
' properties. Every save writes a small text file that names the draft and the settings handed in.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices

Namespace SolidEdgeStub
    <ProgId("SolidEdge.Application")>
    Public Class Application
        Friend ReadOnly Parameter As New Dictionary(Of Integer, Object)
        Private ReadOnly strDokument As String = Environment.GetEnvironmentVariable("SE_ACTIVE_DOCUMENT")

        Public ReadOnly Property ActiveDocument As Document
            Get
                If String.IsNullOrEmpty(strDokument) Then Throw New InvalidOperationException("Kein Dokument geöffnet")
                Return New Document(Me, strDokument)
            End Get
        End Property

        Public ReadOnly Property ActiveEnvironment As String
            Get
                Select Case LCase(Path.GetExtension(strDokument))
                    Case ".dft" : Return "Detail"
                    Case ".par" : Return "Part"
                    Case ".psm" : Return "SheetMetal"
                    Case ".asm" : Return "Assembly"
                End Select
                Return ""
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As SheetWindow
            Get
                Return New SheetWindow(ActiveDocument)
            End Get
        End Property

        ''' <summary>
        ''' In this stub the text is written to standard output, unlike Solid Edge, which shows it
        ''' in its status bar; the export test reads the program's messages from that output.
        ''' </summary>
        Public WriteOnly Property StatusBar As String
            Set(value As String)
                Console.WriteLine(value)
            End Set
        End Property

        Public Sub SetGlobalParameter(Parameter As Integer, Value As Object)
            Me.Parameter(Parameter) = Value
        End Sub
    End Class

    Public Class Document
        Private ReadOnly objApp As Application
        Public ReadOnly Property Name As String
        Public ReadOnly Property Path As String
        Public ReadOnly Property Properties As New PropertySets

        Friend Sub New(App As Application, FullName As String)
            objApp = App
            Name = IO.Path.GetFileName(FullName)
            Path = IO.Path.GetDirectoryName(FullName)
            If File.Exists(FullName) Then
                For Each strZeile As String In File.ReadAllLines(FullName)
                    If strZeile.StartsWith("[") Then
                        Properties.Liste.Add(New PropertySet)
                    ElseIf strZeile.Contains("=") AndAlso Properties.Count > 0 Then
                        Properties.Item(Properties.Count).Liste.Add(New [Property](strZeile))
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Unlike Solid Edge, which saves a converted copy of the document, this stub writes only a
        ''' text list: the draft's name, then every global parameter set so far in the form
        ''' "SetGlobalParameter key = value".
        ''' </summary>
        Public Sub SaveCopyAs(NewName As String)
            Dim strText As String = "SaveCopyAs " & Name & vbLf
            For Each objPar In objApp.Parameter
                strText &= "SetGlobalParameter " & objPar.Key & " = " & CStr(objPar.Value) & vbLf
            Next
            File.WriteAllText(NewName, strText)
        End Sub
    End Class

    ' Solid Edge's collections count from 1.
    Public Class Sammlung(Of T)
        Friend ReadOnly Liste As New List(Of T)
        Public ReadOnly Property Count As Integer
            Get
                Return Liste.Count
            End Get
        End Property
        Public Function Item(Index As Integer) As T
            Return Liste(Index - 1)
        End Function
    End Class

    Public Class PropertySets
        Inherits Sammlung(Of PropertySet)
    End Class

    Public Class PropertySet
        Inherits Sammlung(Of [Property])
    End Class

    Public Class [Property]
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As String

        Friend Sub New(Zeile As String)
            Name = Zeile.Substring(0, Zeile.IndexOf("="))
            Value = Zeile.Substring(Zeile.IndexOf("=") + 1)
        End Sub
    End Class

    Public Class SheetWindow
        Private ReadOnly objDoc As Document

        Friend Sub New(Doc As Document)
            objDoc = Doc
        End Sub

        ''' <summary>
        ''' Unlike Solid Edge, this stub writes no image: the file holds only the draft's name and
        ''' the arguments as text.
        ''' </summary>
        Public Sub SaveAsImage(FileName As String, Width As Integer, Height As Integer, Resolution As Integer,
                               ColorDepth As Integer, ImageQuality As Integer, Invert As Boolean)
            File.WriteAllText(FileName, "SaveAsImage " & objDoc.Name & vbLf & "Width = " & Width & vbLf & "Height = " & Height & vbLf &
                              "Resolution = " & Resolution & vbLf & "ColorDepth = " & ColorDepth & vbLf &
                              "ImageQuality = " & ImageQuality & vbLf & "Invert = " & Invert & vbLf)
        End Sub
    End Class
End Namespace

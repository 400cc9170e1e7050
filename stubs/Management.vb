' Stand-in for WMI (System.Management), which Mono holds but does not implement. It holds only the
' members that WH_System calls and answers from this machine: the processor from /proc/cpuinfo,
' drive "C:" from the root file system and /etc/machine-id, the BIOS and disk serials from /sys
' where the machine has them, the domain from Environment.UserDomainName.
Imports System.Collections.Generic
Imports System.IO

Namespace System.Management
    Public Class SelectQuery
        Public ReadOnly Property ClassName As String

        Public Sub New(className As String)
            Me.ClassName = className
        End Sub
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementObject
        Friend ReadOnly Werte As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return Werte(propertyName)
            End Get
        End Property

        Public Function GetPropertyValue(propertyName As String) As Object
            Return Werte(propertyName)
        End Function
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly strKlasse As String

        Public Sub New(query As SelectQuery)
            strKlasse = query.ClassName
        End Sub

        ' queryString has the form "SELECT * FROM <class>".
        Public Sub New(scope As String, queryString As String)
            strKlasse = Trim(Split(queryString, " FROM ", , CompareMethod.Text)(1))
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim objMo As New ManagementObject

            Select Case LCase(strKlasse)
                Case "win32_processor"
                    objMo.Werte("ProcessorID") = ProzessorID()
                Case "win32_logicaldisk"
                    objMo.Werte("Name") = "C:"
                    objMo.Werte("VolumeSerialNumber") = UCase(File.ReadAllText("/etc/machine-id").Substring(0, 8))
                    objMo.Werte("FreeSpace") = CULng(New DriveInfo("/").AvailableFreeSpace)
                Case "win32_bios"
                    objMo.Werte("SerialNumber") = LeseDatei("/sys/class/dmi/id/product_serial")
                Case "win32_ntdomain"
                    objMo.Werte("DomainName") = Environment.UserDomainName
                Case "win32_diskdrive"
                    For Each strDisk As String In Directory.GetDirectories("/sys/block")
                        objMo.Werte("SerialNumber") = If(LeseDatei(strDisk & "/device/serial"), LeseDatei(strDisk & "/serial"))
                        If objMo.Werte("SerialNumber") IsNot Nothing Then Exit For
                    Next
                Case Else
                    Return New ManagementObjectCollection
            End Select

            Return New ManagementObjectCollection From {objMo}
        End Function

        Private Shared Function LeseDatei(strPfad As String) As String
            If File.Exists(strPfad) Then Return Trim(File.ReadAllText(strPfad))
            Return Nothing
        End Function

        ' As on Windows: the feature bits (CPUID EDX) from the flags, then the signature (CPUID EAX)
        ' from family, model and stepping of the first processor.
        Private Shared Function ProzessorID() As String
            Dim objFeld As New Dictionary(Of String, String)
            Dim strBits() As String = Split("fpu vme de pse tsc msr pae mce cx8 apic - sep mtrr pge mca cmov pat pse36 pn clflush - dts acpi mmx fxsr sse sse2 ss ht tm ia64 pbe")
            Dim lEDX As ULong = 0
            Dim lFamilie As ULong
            Dim lModell As ULong
            Dim lBasis As ULong

            For Each strZeile As String In File.ReadAllLines("/proc/cpuinfo")
                If strZeile.Trim = "" Then Exit For
                objFeld(Split(strZeile, ":")(0).Trim) = Mid(strZeile, InStr(strZeile, ":") + 1).Trim
            Next

            For Each strFlag As String In Split(objFeld("flags"))
                Dim iBit As Integer = Array.IndexOf(strBits, strFlag)
                If iBit >= 0 Then lEDX = lEDX Or (1UL << iBit)
            Next

            ' Family and model above 15 go into the extended fields.
            lFamilie = CULng(objFeld("cpu family"))
            lModell = CULng(objFeld("model"))
            lBasis = Math.Min(lFamilie, 15UL)
            Return (lEDX << 32 Or (lFamilie - lBasis) << 20 Or (lModell >> 4) << 16 Or lBasis << 8 Or (lModell And 15UL) << 4 Or
                    CULng(objFeld("stepping"))).ToString("X16")
        End Function
    End Class
End Namespace

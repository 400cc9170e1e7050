' Licence and machine-identification helpers. SystemCode builds a space-separated string from the
' computer name and hex values of the volume serial, a timestamp, the MAC address, the free space
' and the CPU ID, each scaled by Konvertiere with cAppNum. PrüfeLizenz recomputes the machine
' values and compares them with fields of a licence code through bTesteLizenz. PrüfeDomain grants
' access by Windows domain name. iAppNum is shared module state that PrüfeDomain, PrüfeLizenz and
' bTesteLizenz read, so it must be set before any of them is called.
Option Explicit On
Imports System.Windows.Forms
Imports System.Management
Imports Microsoft.VisualBasic

Module WH_System
    Public Const cAppNum = 97 'EINGABE:  Programm FIX
    Public iAppNum As Integer

    ''' <summary>
    ''' Lower-cases the domain name; the Substring covers the whole string, so the entire name must
    ''' match. One group of domains is accepted for any program. Each other domain is accepted only
    ''' when iAppNum is one of its listed numbers. No match or an exception yields False.
    ''' </summary>
    Function PrüfeDomain()
        Dim strDomain As String = Nothing
        PrüfeDomain = False
        Try
            strDomain = Environment.UserDomainName
            Select Case strDomain.ToLower.Substring(0, strDomain.Length)
                Case "wh_1", "wh_2", "wh_3", "wh_4", "wh_5", "wh_6"
                    PrüfeDomain = True
                ' From here on, each domain case accepts only the program numbers listed under it.
                Case "firma-a"
                    Select Case iAppNum
                        Case 20109, 20110
                            PrüfeDomain = True
                    End Select
                Case "quarivio"
                    Select Case iAppNum
                        Case 21139, 22109
                            PrüfeDomain = True
                    End Select
                Case "lanrario"
                    Select Case iAppNum
                        Case 20104, 20109, 20110
                            PrüfeDomain = True
                    End Select
                Case "ralvebex"
                    Select Case iAppNum
                        Case 20104
                            PrüfeDomain = True
                    End Select
                Case "rallelia"
                    Select Case iAppNum
                        Case 20104, 20109, 20110, 21139
                            PrüfeDomain = True
                    End Select
                Case "fenvelix"
                    Select Case iAppNum
                        Case 20105, 20109, 20110, 21139
                            PrüfeDomain = True
                    End Select
                Case "talsanex-intl"
                    Select Case iAppNum
                        Case 20104, 20109, 20110, 21139
                            PrüfeDomain = True
                    End Select
                Case "fenriza-corp"
                    Select Case iAppNum
                        Case 20104, 20109, 20110, 21106
                            PrüfeDomain = True
                    End Select
                Case "lkw-zalvivia"
                    Select Case iAppNum
                        Case 20109, 20110
                            PrüfeDomain = True
                    End Select
                Case "firma-d"
                    Select Case iAppNum
                        Case 20109, 20110, 21174
                            PrüfeDomain = True
                    End Select
            End Select
        Catch ex As Exception
            MessageBox.Show("ACHTUNG: Fehler bei Prüfe Domain", "FEHLER", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    ''' <summary>
    ''' Computers whose name starts with "WH_" pass without checking; Left is case-sensitive.
    ''' Otherwise the code must have exactly six space-separated fields. Fields 1 to 4 are compared
    ''' with the program value, volume, MAC and CPU of this machine. Fields 0 and 5 are not checked.
    ''' </summary>
    Function PrüfeLizenz(ByVal sLicCode As String) As Boolean
        Dim sSplitData() As String
        Dim sCPU As String
        Dim sVol As String
        Dim sMAC As String
        Dim sAPP As String
        Dim dAppNum As Double
        Dim bCode(5) As Boolean

        PrüfeLizenz = False

        If Left(My.Computer.Name, 3) = "WH_" Then
            PrüfeLizenz = True

            Exit Function
        End If

        Try
            ' The hex serial is parsed in base 16, multiplied by cAppNum and written back as 16
            ' hex digits.
            sVol = Konvertiere(Convert.ToUInt64(LeseVolume("VolumeSerialNumber"), 16), cAppNum)
            sMAC = Konvertiere(Convert.ToUInt64(LeseMAC(), 16), cAppNum)
            ' The CPU ID's hex digits are summed, multiplied by cAppNum, and then multiplied again
            ' inside Konvertiere.
            sCPU = Konvertiere(Convert.ToUInt64(Quersumme(LeseCPU()) * cAppNum), cAppNum)
            dAppNum = cAppNum
            ' The program value is iAppNum times cAppNum squared, in unpadded hex. For example,
            ' iAppNum 1 gives 97*97 = 9409, which is "24c1".
            sAPP = CULng(iAppNum * dAppNum * dAppNum).ToString("x")    'CInt heißt Rundung!

            sSplitData = Split(sLicCode, " ")

            ' A wrong field count shows a message and returns False.
            If UBound(sSplitData) <> 5 Then
                MessageBox.Show("Systemnummer entspricht nicht den notwendigen Vorgabewerten!", "FEHLER", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Function
            End If

            bCode(1) = bTesteLizenz(sSplitData(1), sAPP)
            bCode(2) = bTesteLizenz(sSplitData(2), sVol)
            bCode(3) = bTesteLizenz(sSplitData(3), sMAC)
            bCode(4) = bTesteLizenz(sSplitData(4), sCPU)

            PrüfeLizenz = bCode(1) And bCode(2) And bCode(3) And bCode(4)

        Catch ex As Exception
            MessageBox.Show("ACHTUNG: Fehler bei Prüfe Lizenz", "FEHLER", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    ''' <summary>
    ''' Divides the code by iAppNum and the system value by cAppNum as Doubles, rounds each to
    ''' UInt64, and accepts only when both are equal. If the code value is smaller, the unsigned
    ''' subtraction overflows (VB checks by default) and the exception reaches the caller's catch,
    ''' which counts as failure.
    ''' </summary>
    Function bTesteLizenz(ByVal sCode As String, ByVal sSystem As String) As Boolean
        Dim u64Code As UInt64
        Dim u64System As UInt64

        u64Code = CType(Convert.ToUInt64(sCode, 16) / iAppNum, UInt64)
        u64System = CType(Convert.ToUInt64(sSystem, 16) / cAppNum, UInt64)

        If Math.Abs(CInt(u64Code - u64System)) < 1 Then
            bTesteLizenz = True
        Else
            bTesteLizenz = False
        End If
    End Function

    ''' <summary>
    ''' Field order is name, volume, timestamp, MAC, free space, CPU. Because of the timestamp field
    ''' the result differs on every call. Any failure shows a message and returns an empty string.
    ''' </summary>
    Function SystemCode() As String
        Dim sSYS As String = My.Computer.Name
        Dim sVol As String = Nothing
        Dim sMAC As String = Nothing
        Dim sFree As String = Nothing
        Dim sCPU As String = Nothing

        Try
            SystemCode = ""

            'Konvertieren Volume
            sVol = LeseVolume("VolumeSerialNumber")
            sVol = Konvertiere(Convert.ToUInt64(sVol, 16), cAppNum)    'CInt heißt Rundung!

            'Datum
            Dim sDat As String = Format(DateTime.Now, "yyyyMMddHHmmss")
            ' The timestamp and the free space are parsed as decimal, while the other values are
            ' parsed as hex.
            sDat = Konvertiere(Convert.ToUInt64(sDat), cAppNum)    'CInt heißt Rundung!

            'Konvertieren MAC
            sMAC = LeseMAC()
            sMAC = Konvertiere(Convert.ToUInt64(sMAC, 16), cAppNum)    'CInt heißt Rundung!

            'Konvertieren VolumeFreeSpace
            sFree = LeseVolume("FreeSpace")
            sFree = Konvertiere(Convert.ToUInt64(sFree), cAppNum)

            'Konvertieren CPU
            sCPU = LeseCPU()
            sCPU = Konvertiere(Convert.ToUInt64(Quersumme(sCPU) * cAppNum), cAppNum)    'CInt heißt Rundung!

            SystemCode = sSYS & " " & sVol & " " & sDat & " " & sMAC & " " & sFree & " " & sCPU
        Catch ex As Exception
            MessageBox.Show("ACHTUNG: Fehler bei Ermittlung SysID Lizenz", "FEHLER", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Function

    ''' <summary>
    ''' The parameter iAppNum hides the module field. The input is scaled by iAppNum/cAppNum, so 194
    ''' gives a factor of 2.
    ''' </summary>
    Function RechneCode(ByVal sCode As String, ByVal iAppNum As UShort) As String
        Dim sTemp As String = ""

        sTemp = Konvertiere(Convert.ToUInt64(sCode, 16), iAppNum / cAppNum)

        RechneCode = sTemp
    End Function

    Function Konvertiere(ByVal lInput As ULong, ByVal dAppnum As Double) As String
        Konvertiere = ""

        ' The Double product is converted back to ULong with rounding, and a product above the
        ' ULong range throws. For example, 16*97 = 1552 gives "0000000000000610".
        lInput = lInput * dAppnum

        Konvertiere = lInput.ToString("x16")
    End Function

    ''' <summary>
    ''' Sums the hex digit values, so "1F" gives 1+15 = 16. An empty string gives 0, and a non-hex
    ''' character makes Convert throw.
    ''' </summary>
    Function Quersumme(ByVal sInput As String) As ULong
        Dim lSum As ULong = 0
        Dim sTemp As String = Nothing

        For I As Integer = 0 To Len(sInput) - 1
            sTemp = sInput.Substring(I, 1)
            lSum = lSum + Convert.ToUInt64(sTemp, 16)
        Next

        Quersumme = lSum
    End Function

    ''' <summary>
    ''' LeseDomain, LeseCPU and LeseBios each return the trimmed property from the first WMI
    ''' instance their query returns.
    ''' </summary>
    Function LeseDomain(ByVal sWas As String) As String
        Dim objSearch As New SelectQuery("win32_NTDomain")
        Dim objMOS As New ManagementObjectSearcher(objSearch)

        LeseDomain = ""
        LeseDomain = Trim(CStr(CType(objMOS.Get()(0), ManagementObject)(sWas)))
    End Function

    Function LeseCPU() As String
        Dim objSearch As New SelectQuery("win32_Processor")
        Dim objMOS As New ManagementObjectSearcher(objSearch)

        LeseCPU = ""
        LeseCPU = Trim(CStr(CType(objMOS.Get()(0), ManagementObject)("ProcessorID")))    'Test - für lesen von Fingerprint
    End Function

    Function LeseBios(ByVal sWas As String) As String
        Dim objMOS As New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_BIOS")

        LeseBios = ""
        LeseBios = Trim(CStr(CType(objMOS.Get()(0), ManagementObject)(sWas)))
    End Function

    ''' <summary>
    ''' Only the C: drive is read. If no C: drive is found or the query fails, the result is an
    ''' empty string.
    ''' </summary>
    Function LeseVolume(ByVal sWas As String) As String
        Dim objSearch As New SelectQuery("win32_LogicalDisk")
        Dim objMOS As New ManagementObjectSearcher(objSearch)
        Dim objMo As ManagementObject

        LeseVolume = ""

        Try
            For Each objMo In objMOS.Get()
                If (objMo("Name") = "C:") Then
                    LeseVolume = Trim(CStr(objMo.Item(sWas)))
                    Exit For
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("ACHTUNG: Fehler bei Ermittlung LeseVolume", "FEHLER", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    ''' <summary>
    ''' Takes the first adapter in enumeration order that is neither loopback nor tunnel, whether or
    ''' not it is up. PhysicalAddress.ToString gives hex digits without separators, which callers
    ''' parse in base 16. If no adapter qualifies, the fixed fallback is returned.
    ''' </summary>
    Function LeseMAC() As String
        Dim nics() As System.Net.NetworkInformation.NetworkInterface
        Dim port As System.Net.NetworkInformation.NetworkInterface

        LeseMAC = "00aa00bb00cc" 'falls nichts gefunden wurde

        nics = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces

        For Each port In nics
            If port.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback AndAlso port.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Tunnel Then
                LeseMAC = Trim(port.GetPhysicalAddress.ToString)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the requested property of the first disk drive only, or an empty string if there is
    ''' none.
    ''' </summary>
    Function LeseDisk(ByVal sWas As String) As String
        Dim objSearch As New SelectQuery("win32_DiskDrive")
        Dim objMOS As New ManagementObjectSearcher(objSearch)
        Dim option1 As ManagementObject

        LeseDisk = ""

        For Each option1 In objMOS.Get()
            LeseDisk = Trim(CStr(option1.GetPropertyValue(sWas)))
            Exit For
        Next
    End Function

End Module

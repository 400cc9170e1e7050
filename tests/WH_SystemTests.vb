Imports Xunit

Public Class WH_SystemTests
    ''' <summary>
    ''' True only for strings of exactly 16 characters that parse as a hexadecimal ULong.
    ''' </summary>
    Private Shared Function Hex16(ByVal sWert As String) As Boolean
        Return sWert.Length = 16 AndAlso ULong.TryParse(sWert, Globalization.NumberStyles.HexNumber, Nothing, Nothing)
    End Function

    <Fact>
    Public Sub SystemCodeHoldsThisMachinesValues()
        ' Six fields separated by spaces are expected: the computer name, then five 16-digit hex
        ' values.
        Dim sFelder() As String = Split(SystemCode(), " ")

        Assert.Equal(6, sFelder.Length)
        Assert.Equal(My.Computer.Name, sFelder(0))
        Assert.All(sFelder.Skip(1), Sub(sFeld) Assert.True(Hex16(sFeld), sFeld))
        Assert.Equal(Konvertiere(Convert.ToUInt64(LeseVolume("VolumeSerialNumber"), 16), cAppNum), sFelder(1))
        Assert.Equal(Konvertiere(Convert.ToUInt64(LeseMAC(), 16), cAppNum), sFelder(3))
        ' Fields 1, 3 and 5 are recomputed here from the volume serial, the MAC address and the
        ' processor, each through Konvertiere with cAppNum.
        Assert.Equal(Konvertiere(Quersumme(LeseCPU()) * cAppNum, cAppNum), sFelder(5))
    End Sub

    ' Each field lies one step beside this machine's value: refused, without an exception.
    <Fact>
    Public Sub PrüfeLizenzAndPrüfeDomainRefuseThisMachine()
        Dim sFelder() As String = Split(SystemCode(), " ")
        ' The second field is 97 * 97 * 97 + 97 = 912770, written in lower-case hex.
        Dim sCode As String = "x " & CULng(97 * 97 * 97 + 97).ToString("x")

        For Each iFeld As Integer In {1, 3, 5}
            sCode &= " " & (Convert.ToUInt64(sFelder(iFeld), 16) + 97UL).ToString("x")
        Next
        iAppNum = 97

        Assert.False(PrüfeLizenz(sCode & " x"))
        Assert.False(PrüfeDomain())
    End Sub

    <Fact>
    Public Sub KonvertiereRechneCodeQuersumme()
        ' 255 * 97 = 24735 = 0x609f, padded to 16 lower-case hex digits.
        Assert.Equal("000000000000609f", Konvertiere(255, 97))
        ' "ff" is 255; the expected 0x1fe is 510, twice 255.
        Assert.Equal("00000000000001fe", RechneCode("ff", 194))
        ' "1F" sums its hex digits, 1 + 15 = 16; an empty string gives 0.
        Assert.Equal(16UL, Quersumme("1F"))
        Assert.Equal(0UL, Quersumme(""))
    End Sub
End Class

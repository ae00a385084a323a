Imports ZentaNo

Public Class VarsFuncTests

    <Fact>
    Public Sub HexIsReadLowByteFirst()
        ' Bytes are read low first: E8 03 is 0x03E8 = 1000, 6EF6FFFF is read as a signed 32-bit
        ' -2450, and non-hex gives 0.
        Assert.Equal("1000", VarsFunc.ConvertPOSRHextoDec("E8030000"))
        Assert.Equal("1000", VarsFunc.ConvertPOSRHextoDec("E803"))
        Assert.Equal("0", VarsFunc.ConvertPOSRHextoDec("ZZ"))
        Assert.Equal("-2450", VarsFunc.ConvertPOSRHextoDec("6EF6FFFF"))
    End Sub

    <Fact>
    Public Sub ReverseSwapsPairsAndReverseBytesItsWord()
        ' Pairs of characters are reversed, not single characters: A1 B2 C3 becomes C3 B2 A1.
        Assert.Equal("C3B2A1", VarsFunc.Reverse("A1B2C3"))
        Assert.Equal(&HDDCCBBAAUI, VarsFunc.ReverseBytes(&HAABBCCDDUI, 4))
        Assert.Equal(&HBBAAUI, VarsFunc.ReverseBytes(&HAABBCCDDUI, 2))
        Assert.Equal(0UI, VarsFunc.ReverseBytes(&HAABBCCDDUI, 3))
    End Sub

End Class

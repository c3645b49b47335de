''' <summary>
''' Asserts that with no licence present Refresh, the aam call on zr's result and ReleaseLicense all
''' return False, that twice one secondary-index entry plus two others does not make 10, and that
''' ComputeCode of the licence string differs from GetExpectedCode.
''' </summary>
Public Class LicenceTests
    <Fact>
    Public Sub ServerRefusalLeavesWeightedSumShortOfTen()
        Assert.False(LicenseManager.Refresh())
        Assert.NotEqual(10, 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9))
        Assert.False(LicenseSupport.aam(LicenseSupport.zr()))
        Assert.False(LicenseSupport.ReleaseLicense())
    End Sub

    <Fact>
    Public Sub CodeFromLicenceDataNeverMatchesWithoutLicence()
        ' The CRC-32 check value of "123456789" is CBF43926; the bytes come out low byte first.
        Assert.Equal("2639F4CB", LookupTables.ComputeCode("123456789"))
        Assert.NotEqual(LookupTables.ComputeCode("EE81EF21TE65OE85UH21"), LookupTables.GetExpectedCode())
    End Sub
End Class

''' <summary>
''' The rules that the jobs rest on and that need no database: SQL literals, unit and currency
''' conversions, rounding, and the error texts that RaiseError reads from the resources.
''' </summary>
Public Class RulesTests

    <Fact>
    Public Sub FixField_BuildsSqlLiterals()
        Assert.Equal("'O''Brien'", FixField("O'Brien", NCFieldType.ncString))
        Assert.Equal("NULL", FixField("", NCFieldType.ncString))
        Assert.Equal("NULL", FixField(DBNull.Value, NCFieldType.ncString))
        Assert.Equal("'3/7/2024'", FixField(#3/7/2024#, NCFieldType.ncDate))
        ' Years SQL Server cannot hold are moved into its range.
        Assert.Equal("'1/2/1900'", FixField(#1/2/1850#, NCFieldType.ncDate))
        Assert.Equal("1", FixField(True, NCFieldType.ncYesNo))
        Assert.Equal("0", FixField("", NCFieldType.ncYesNo))
        Assert.Equal("12.5", FixField(12.5, NCFieldType.ncAmount).ToString())
    End Sub

    <Fact>
    Public Sub FixValue_QuotesCutsAndKeepsNumbersBare()
        Assert.Equal("'a''b'", modDalFuncs.FixValue("a'b", "String", 0))
        Assert.Equal("'abc'", modDalFuncs.FixValue("abcdef", "String", 3))
        Assert.Equal("NULL", modDalFuncs.FixValue("", "String", 0))
        Assert.Equal("NULL", modDalFuncs.FixValue(Nothing, "String"))
        Assert.Equal("'12/31/2023'", modDalFuncs.FixValue(#12/31/2023#, "Date", 0))
        Assert.Equal("12.5", modDalFuncs.FixValue(12.5, "Number", 0))
        ' A numeric-looking string stays a string when the type says so.
        Assert.Equal("'0042'", modDalFuncs.FixValue("0042", "String", 0))
    End Sub

    <Fact>
    Public Sub FixFX_WritesSqlNumbersWhateverTheCulture()
        Dim saved = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Assert.Equal("1234.5", modDalFuncs.FixFX(1234.5, NC_FX.NC_ConvertToUS))
            Assert.Equal("1234,5", modDalFuncs.FixFX(1234.5, NC_FX.NC_ConvertToFX))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub QuantitiesAndAmounts_ConvertBetweenStockAndLineUnits()
        ' A line sold by the dozen (rate 12): 24 in stock shows as 2, and 2 saves as 24.
        Assert.Equal(2.0, GetDisplayQty(12, 24))
        Assert.Equal(24.0, GetSaveQty(12, 2))
        ' A unit price of 1.5 shows as 18 a dozen, and saves back as 1.5.
        Assert.Equal(18.0, GetDisplayAmount(12, 1.5))
        Assert.Equal(1.5, GetSaveAmount(12, 18))
        ' In a currency at 2 to the home one, 10 at home shows as 5 and 5 saves as 10; 0 means no rate.
        Assert.Equal(5.0, GetDisplayFX(10, 2))
        Assert.Equal(10.0, GetSaveFX(5, 2))
        Assert.Equal(10.0, GetDisplayFX(10, 0))
        Assert.Equal(7.5, GetSaveAmount(1, 15, 0.5))
    End Sub

    <Fact>
    Public Sub Round_HalfUpOrBankers()
        Assert.Equal(2.35, modErrorHandler.Round(2.345, 2))
        Assert.Equal(-2.35, modErrorHandler.Round(-2.345, 2))
        ' Bankers' rounding sends an exact tie to the even neighbour.
        Assert.Equal(0.12, modErrorHandler.Round(0.125, 2, True))
        Assert.Equal(4.0, modErrorHandler.Round(3.5, 0, True))
        Assert.Equal(1.13, RoundUpAmount(1.125))
    End Sub

    <Fact>
    Public Sub NextSeqNo_CountsOnTheTrailingDigits()
        Assert.Equal("LOT010", NextSeqNo(SeqTypes.Lot, "LOT009", 1))
        Assert.Equal("A100", NextSeqNo(SeqTypes.Lot, "A99", 1))
        Assert.Equal("SN-0042", NextSeqNo(SeqTypes.Item, "SN-0007", 1, 41))
        Assert.Equal("", NextSeqNo(SeqTypes.Lot, "NODIGITS", 1))
    End Sub

    <Fact>
    Public Sub ErrorTexts_ComeFromTheEmbeddedResources()
        Assert.Equal("Invalid Parameter: {0}.", GetErrorTextFromResource(520))
        Assert.Null(GetErrorTextFromResource(594))
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() RaiseError(ERR_NO_RECORD, "RulesTests"))
        Assert.Equal("The Line Number cannot be changed..", ex.Message)
    End Sub

End Class

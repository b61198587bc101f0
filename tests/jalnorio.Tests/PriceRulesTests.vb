' 呼値・市場・取引区分・執行条件・注文種別の変換 (ModuleUnion.vb)
Public Class PriceRulesTests

    <Fact>
    Public Sub Ticks_follow_the_price_bands()
        ' 帯をまたぐと刻みが変わる
        Assert.Equal(3005L, IZA_TICKPRICE(2999, 2))
        ' One tick down from 3000 uses the lower band's tick of 1.
        Assert.Equal(2999L, IZA_TICKPRICE(3000, -1))
        ' Ten ticks below 5 would go negative, so the result stops at 0.
        Assert.Equal(0L, IZA_TICKPRICE(5, -10))
        ' IZA_PRICENORMAL moves a price up to the next valid one: 3001 to 3005, 4999 to 5000,
        ' 29991 to 30000. A valid price such as 2500 stays the same.
        Assert.Equal(3005L, IZA_PRICENORMAL(3001))
        Assert.Equal(5000L, IZA_PRICENORMAL(4999))
        Assert.Equal(30000L, IZA_PRICENORMAL(29991))
        Assert.Equal(2500L, IZA_PRICENORMAL(2500))
        ' The order of the two prices does not matter. From 2998 to 3000 is 2 ticks of 1, and from
        ' 3000 to 3010 is 2 ticks of 5, so 4 in all.
        Assert.Equal(4L, IZA_TICKRANGE(2998, 3010))
        Assert.Equal(4L, IZA_TICKRANGE(3010, 2998))
        Assert.Equal(0L, IZA_TICKRANGE(3001, 3005))
        Assert.Equal(1L, IZA_TICK(2999))
        Assert.Equal(5L, IZA_TICK(3000))
        ' A very large price gets a tick of 100000, and a negative price gets 0.
        Assert.Equal(100000L, IZA_TICK(60000000))
        Assert.Equal(0L, IZA_TICK(-1))
    End Sub

    <Fact>
    Public Sub Market_codes()
        ' Known market names become one-letter codes. An unknown name such as NYSE passes through
        ' unchanged.
        Assert.Equal("t", ConvMarketCode("東証プライム"))
        Assert.Equal("t", ConvMarketCode("T"))
        Assert.Equal("o", ConvMarketCode("大証"))
        Assert.Equal("q", ConvMarketCode("JQ"))
        Assert.Equal("n", ConvMarketCode("名証"))
        Assert.Equal("f", ConvMarketCode("福証"))
        Assert.Equal("NYSE", ConvMarketCode("NYSE"))
    End Sub

    <Fact>
    Public Sub Trade_kinds()
        Assert.Equal("", Conv取引区分(""))
        Assert.Equal("現物", Conv取引区分("現物"))
        ' 一般信用(14日) maps to 無期限, not to 14日. Only the bare 14日 stays 14日.
        Assert.Equal("無期限", Conv取引区分("一般信用(14日)"))
        Assert.Equal("1日", Conv取引区分("日計り"))
        Assert.Equal("制度", Conv取引区分("制度信用(6ヶ月)"))
        Assert.Equal("14日", Conv取引区分("14日"))
        Assert.Equal("その他", Conv取引区分("その他"))
    End Sub

    <Fact>
    Public Sub Execution_conditions()
        ' For empty input, the second argument decides between 成行 and an empty result.
        Assert.Equal("成行", Conv執行条件("", True))
        Assert.Equal("", Conv執行条件("", False))
        Assert.Equal("指値", Conv執行条件("指", False))
        Assert.Equal("寄成", Conv執行条件("寄付き成行", False))
        Assert.Equal("逆指", Conv執行条件("逆指値", False))
        Assert.Equal("不成", Conv執行条件("指成", False))
        Assert.Equal("IOC指", Conv執行条件("ioc指", False))
        Assert.Equal("日計り", Conv執行条件("日計", False))
    End Sub

    <Fact>
    Public Sub Order_kinds()
        ' Full-width letters and surrounding spaces are normalized. Unknown text gives ERROR, and
        ' empty text stays empty.
        Assert.Equal("IFDO", Conv注文種別("ＩＦＤＯ"))
        Assert.Equal("IFD", Conv注文種別(" IFD "))
        Assert.Equal("OCO", Conv注文種別("OCO"))
        Assert.Equal("ERROR", Conv注文種別("XYZ"))
        Assert.Equal("", Conv注文種別(""))
    End Sub

End Class

Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports IxnoNex
Imports IxnoNex.SellingPriceCalculation
Imports J2.J2Errors
Imports J2.J2EventArg
Imports J2BasePI
Imports Xunit

''' <summary>
''' Exercises PI end to end through an in-memory host and the PriceList.xlsx workbook. The expected
''' values follow from that workbook's rows and the settings built by NewHost.
''' </summary>
Public Class PITests

    ''' <summary>The host's part: stored settings, exchange rates and the log, wired to PI's events.</summary>
    Private Class Host
        ''' <summary>
        ''' Each Host creates its own PI, so no plug-in state is shared between tests.
        ''' </summary>
        Public WithEvents Plugin As New PI()
        ''' <summary>
        ''' The host answers GET with this text. A Host built without NewHost therefore hands the
        ''' plug-in "", which DeserializeFromXML reads as defaults.
        ''' </summary>
        Public Settings As String = ""
        ''' <summary>
        ''' Counts SET actions, so a test can tell a saved edit from a discarded one.
        ''' </summary>
        Public Saves As Integer
        ''' <summary>
        ''' Only USD is known, at rate 2; a test clears this to make every lookup cancel.
        ''' </summary>
        Public ReadOnly Rates As New Dictionary(Of String, Decimal) From {{"USD", 2D}}
        Public ReadOnly Log As New List(Of LogMessageEventArgs)
        ''' <summary>
        ''' Must be set before the Settings item is clicked, otherwise OnPropertyGridSettings throws
        ''' NullReferenceException.
        ''' </summary>
        Public Edit As Action(Of clsPluginSettings, CancelEventArgs)

        Private Sub OnSettingsAction(sender As iJ2BasePI, e As PluginSettingsEventArgs) Handles Plugin.SettingsAction
            If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.GET Then
                e.SettingValue = Settings
            Else
                Settings = e.SettingValue
                Saves += 1
            End If
        End Sub

        Private Sub OnGetExchangeRate(sender As Object, e As ReturnObjectEventArgs) Handles Plugin.GetExchangeRate
            If Rates.ContainsKey(e.Parameter) Then e.ReturnObject = Rates(e.Parameter) Else e.Cancel = True
        End Sub

        Private Sub OnLogMessage(sender As Object, e As LogMessageEventArgs) Handles Plugin.LogMessage
            Log.Add(e)
        End Sub

        Private Sub OnPropertyGridSettings(sender As Object, e As CancelEventArgs) Handles Plugin.PropertyGridSettings
            ' Relies on PI raising PropertyGridSettings with its settings object as sender; any
            ' other sender would throw InvalidCastException.
            Edit(DirectCast(sender, clsPluginSettings), e)
        End Sub

        ''' <summary>Imports tests/PriceList.xlsx, handed on as a local file when no path is given.</summary>
        Public Function Import(Optional path As String = "PriceList.xlsx") As Dictionary(Of String, XElement)
            ' A Nothing path passes no stream, and the plug-in then opens the file named in the
            ' settings. Using accepts a Nothing resource and simply skips disposal.
            Using sr = If(path Is Nothing, Nothing, New StreamReader(File.OpenRead(path)))
                ' "SUP1" comes back as every row's StkSupplier.
                Return Plugin.PreProcessData(sr, Nothing, "SUP1")
            End Using
        End Function
    End Class

    ''' <summary>Settings whose calculation "P" prices category P; the other calculations follow.</summary>
    Private Shared Function NewHost(ParamArray others As SellingPriceCalculation()) As Host
        ' The padded, lower-case category " hw " is expected back as "HW", and a margin of 15 is
        ' expected as 0.15.
        Dim s As New clsPluginSettings With {
            .UNCFilePath = "PriceList.xlsx", .SourceCurrency = "USD", .CategoryCode = " hw ",
            .CategoryDescription = "Supplier Products", .BrandName = "Acme", .SupplierIdentifier = "ABC",
            .DefaultProtectedMargin = 15, .NominalCOGSDefault = "5000", .NominalIncomeDefault = "4000",
            .NominalAssetDefault = "1000", .NominalWIPDefault = "1100"}
        ' Trace for the first test (CAS 300, EUL 500, freight 15, standard cost 390). SP1 = 390 ×
        ' 1.25 + 5 + 15 = 507.5, so the percentage is applied before the amount and freight. SP2 =
        ' 500 × 1.1 = 550. SP3 takes landed 515 unchanged. SP4 has no base price, so it is 0 + 7 +
        ' 15 = 22. Freight 5 yields 15 on CAS 300.
        s.Calculations.Add(New SellingPriceCalculation With {
            .Name = "P", .Freight = 5, .StdCostMarkupAmount = 10, .StdCostMarkupPerc = 20,
            .SP1CalculatedOn = enumSyriRioPrice.StdCost, .SellingPrice1MarkupPerc = 25, .SellingPrice1MarkupAmount = 5,
            .SellingPrice1AddFreight = True, .SellingPrice1UpdateOnlyOnInsert = True,
            .SP2CalculatedOn = enumSyriRioPrice.EndUserListPrice, .SellingPrice2MarkupPerc = 10,
            .SP3CalculatedOn = enumSyriRioPrice.LandedRRP,
            .SP4CalculatedOn = enumSyriRioPrice.NULL, .SellingPrice4MarkupAmount = 7, .SellingPrice4AddFreight = True})
        ' The others follow "P". A calculation with an empty Name then serves every category code
        ' that has none of its own.
        s.Calculations.AddRange(others)
        Return New Host With {.Settings = s.SerializeToXML()}
    End Function

    ''' <summary>
    ''' Has an empty Name and no markup, so SP1 equals cost at supplier, for example 50 for CD-2.
    ''' </summary>
    Private Shared ReadOnly Fallback As New SellingPriceCalculation With {.SP1CalculatedOn = enumSyriRioPrice.CostAtSupplier}

    Private Shared Function Num(e As XElement) As Decimal
        Return Decimal.Parse(e.Value, CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub PreProcessDataTurnsSpreadsheetIntoRecordSets()
        ' The default path hands the workbook over as a stream instead of through the settings
        ' path.
        Dim ret = NewHost(Fallback).Import()

        ' Assert.Equal compares sequences in order, so the order of the dictionary's keys is part
        ' of the expectation.
        Assert.Equal({"Stocks", "WebCategories", "WebCategoryItems", "StkCateg", "ExtraData", "Brands", "StockBC"}, ret.Keys)
        Dim stk = ret("Stocks").<Row>.First()
        ' 1000 and 600 at rate 2: EUL 500, CAS 300, freight 15, landed 515, standard cost (300 + 15 + 10) * 1.2.
        Assert.Equal({390D, 507.5D, 550D, 515D, 22D}, {stk.<StkStdCost>(0), stk.<StkSelling1>(0), stk.<StkSelling2>(0), stk.<StkSelling3>(0), stk.<StkSelling4>(0)}.Select(AddressOf Num))
        ' Only StkSelling1 joins the insert-only fields, because only
        ' SellingPrice1UpdateOnlyOnInsert is True.
        Assert.Equal("StkDesc, StkUnitDivisible, StkNomCOGS, StkNomIncome, StkNomAsset, StkNomWIP, StkSelling1", stk.@InsertOnlyFieldList)
        ' StkCode is upper-cased, while StkShortDesc keeps the original "ab-1" after the
        ' SupplierIdentifier prefix "ABC:".
        Assert.Equal("AB-1", stk.<StkCode>.Value)
        ' The description is cut to its first 40 characters; ExtraData below keeps the full text
        ' followed by the code in parentheses.
        Assert.Equal("Widget with a description longer than fo", stk.<StkDesc>.Value)
        Assert.Equal("SUP1", stk.<StkSupplier>.Value)
        Assert.Equal("HW", stk.<StkCateg>.Value)
        Assert.Equal(0.15D, Num(stk.<StkProtectedMargin>(0)))
        Assert.Equal("5000", stk.<StkNomCOGS>.Value)
        Assert.Equal("ABC:ab-1", stk.<StkShortDesc>.Value)
        ' Stock rows refer to the single Brands row through its BUID.
        Assert.Equal(ret("Brands").<Row>.<BUID>.Value, stk.<StkBrand>.Value)
        Assert.Equal("Supplier Products", ret("StkCateg").<Row>.<SCDesc>.Value)
        Dim ed = ret("ExtraData").<Row>.First()
        Assert.Equal("Widget with a description longer than forty characters (ab-1)", ed.<EDData>.Value)
        Assert.Equal("@SAB-1|6,0", ed.@OrigICDERefCode)
        ' One web-category item per imported stock row.
        Assert.Equal(3, ret("WebCategoryItems").<Row>.Count())
        Assert.Empty(ret("StockBC").Elements())
    End Sub

    <Fact>
    Public Sub RowsSkipBlankArticleFallBackOnUnnamedCalculationAndShareBrandAndWebCategories()
        Dim h = NewHost(Fallback)
        ' Passing Nothing makes the plug-in read the workbook named in UNCFilePath.
        Dim ret = h.Import(Nothing)

        ' Three rows survive. The blank-article row is skipped with a warning instead of stopping
        ' the import.
        Assert.Equal({"AB-1", "CD-2", "EF-3"}, ret("Stocks").<Row>.<StkCode>.Select(Function(x) x.Value))
        Dim warning = h.Log.Single(Function(x) x.Severity = LogMessageEventArgs.enumSeverity.WARNING)
        Assert.Equal("Invalid Article Number!" & Environment.NewLine & "Row 2 will be skipped!", warning.Message)
        ' CD-2's category X has no calculation of its own: the unnamed one prices it on CAS 50.
        Assert.Equal(50D, Num(ret("Stocks").<Row>(1).<StkSelling1>(0)))
        ' Rows with the same brand share one Brands row and one StkBrand value.
        Assert.Equal(1, ret("Brands").<Row>.Count())
        Assert.Single(ret("Stocks").<Row>.<StkBrand>.Select(Function(x) x.Value).Distinct())
        Dim wc = ret("WebCategories").<Row>.ToDictionary(Function(x) x.<WCDescription>.Value, Function(x) x)
        ' CategoryDescription becomes the top web category. The category for X is named "Other -
        ' X", and the key order is asserted too.
        Assert.Equal({"Supplier Products", "Hardware", "Other - X"}, wc.Keys)
        Dim top = wc("Supplier Products").<WCUID>.Value
        ' The top category has no backlink; each child links back to the top's WCUID.
        Assert.Empty(wc("Supplier Products").<WCBacklinkUID>)
        Assert.Equal(top, wc("Hardware").<WCBacklinkUID>.Value)
        Assert.Equal(top, wc("Other - X").<WCBacklinkUID>.Value)
        ' AB-1 and EF-3 land in Hardware and CD-2 in "Other - X", in row order.
        Assert.Equal({wc("Hardware").<WCUID>.Value, wc("Other - X").<WCUID>.Value, wc("Hardware").<WCUID>.Value},
                     ret("WebCategoryItems").<Row>.<WCIWCUID>.Select(Function(x) x.Value))
    End Sub

    <Fact>
    Public Sub CategoryWithoutCalculationStopsTheRun()
        ' Without Fallback, category X has no calculation, and the whole import throws instead of
        ' skipping the row.
        Dim ex = Assert.Throws(Of Exception)(Function() NewHost().Import())
        Assert.Equal("There is no Calculation set for Category 'X'", ex.Message)
    End Sub

    <Fact>
    Public Sub CancelledExchangeRateStopsTheRun()
        Dim h = NewHost(Fallback)
        h.Rates.Clear()
        Dim ex = Assert.Throws(Of Exception)(Function() h.Import())
        Assert.Equal("Did not get Exchange Rate for 'USD'", ex.Message)
        ' The run fails before anything is logged, so a cancelled rate stops the import on the
        ' first lookup.
        Assert.Empty(h.Log)
    End Sub

    <Fact>
    Public Sub OtherExtensionsAndMissingFilesAreRefused()
        Dim h = NewHost(Fallback)
        ' GetTempFileName creates an empty .tmp file, and its extension alone triggers the
        ' refusal. Finally deletes the file even when an assertion fails.
        Dim other = Path.GetTempFileName()
        Try
            Dim ex = Assert.Throws(Of NotImplementedException)(Function() h.Import(other))
            Assert.Equal("Files of extension type '.tmp' are not implemented!", ex.Message)
        Finally
            File.Delete(other)
        End Try

        ' Editing the stored XML text redirects the settings path, so Import(Nothing) looks for a
        ' file that does not exist.
        h.Settings = h.Settings.Replace("PriceList.xlsx", "Missing.xlsx")
        Assert.Equal("No import file!", Assert.Throws(Of myAppException)(Function() h.Import(Nothing)).Message)
    End Sub

    <Fact>
    Public Sub SettingsNeedASettingsActionHandler()
        ' A PI with no SettingsAction subscriber throws a plain Exception before any stream is
        ' touched.
        Dim ex = Assert.Throws(Of Exception)(Function() New PI().PreProcessData(Nothing, Nothing, "SUP1"))
        Assert.Equal("Event 'SettingsAction' is not handled!", ex.Message)
    End Sub

    <Fact>
    Public Sub SettingsMenuSavesEditsOnlyWhenTheHandlerClearsCancel()
        ' Built without NewHost, so the plug-in starts from default settings.
        Dim h As New Host()
        Dim settingsItem = h.Plugin.ContextMenuStrip.Items.Cast(Of ToolStripItem).Single(Function(x) x.Text = "Settings")

        ' The edit leaves Cancel as raised, so nothing is saved; the plug-in must raise the event
        ' with Cancel already True.
        h.Edit = Sub(s, e) s.BrandName = "Ignored"
        settingsItem.PerformClick()
        Assert.Equal(0, h.Saves)

        h.Edit = Sub(s, e)
                     ' The discarded edit from the first click did not carry over: this click
                     ' edits a fresh default object.
                     Assert.Equal("", s.BrandName)
                     s.BrandName = "Acme"
                     s.Calculations.Add(New SellingPriceCalculation With {.Name = "P", .SP2CalculatedOn = enumSyriRioPrice.LandedRRP})
                     e.Cancel = False
                 End Sub
        settingsItem.PerformClick()
        Assert.Equal(1, h.Saves)
        Dim saved = clsPluginSettings.DeserializeFromXML(h.Settings)
        Assert.Equal("Acme", saved.BrandName)
        ' Single shows the list round-trips without duplicated entries.
        Assert.Equal(enumSyriRioPrice.LandedRRP, saved.Calculations.Single().SP2CalculatedOn)
    End Sub

End Class

' Turns a spreadsheet of supplier articles into XML row sets for an inter-company stock import,
' and lets the host edit the settings that drive it. PreProcessData takes a stream from the host,
' or opens the file path from settings, checks what kind of stream it is and passes it to
' PreProcessStockData. That method gets the plugin settings and an exchange rate through events
' the host must handle. For each spreadsheet row it builds a stock row, an extra-data row and a
' web-category link, and it also builds shared category, web-category and brand rows. Settings
' always come through RaiseSettingAction, which throws when no handler is attached, so the host
' must wire SettingsAction before any import or settings edit.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports IBSPI
Imports J2
Imports J2.J2Errors
Imports J2.J2EventArg
Imports J2BasePI

''' <summary>
''' Keeps no import state between calls: each import fetches the settings afresh, and the only
''' cached object is the context menu.
''' </summary>
Public Class PI
    Implements IInterCompanyDataExchangePreProcessor
    Implements iJ2BasePI
    Implements IIBSPI
    Implements iJ2BaseSettingsPI
    Implements iLogMessages

    ''' <summary>
    ''' Raised before the row loop, once for each skipped row, and after the loop; handlers get the
    ''' message text and its severity.
    ''' </summary>
    Public Event LogMessage(sender As Object, e As LogMessageEventArgs) Implements iLogMessages.LogMessage
    ''' <summary>
    ''' The handler must put a boxed Decimal in ReturnObject or set Cancel, because
    ''' PreProcessStockData casts the result directly and any other type throws an
    ''' InvalidCastException.
    ''' </summary>
    Public Event GetExchangeRate As ReturnObjectEventHandler Implements IIBSPI.GetExchangeRate
#Region "IInterCompanyDataExchangePreProcessor Implementation"

    Public ReadOnly Property PreProcessorType As enumPreProcessorType = enumPreProcessorType.BYTE_STREAM_DATA Implements IInterCompanyDataExchangePreProcessor.PreProcessorType
    Public ReadOnly Property FileDialogFilter() As String Implements IInterCompanyDataExchangePreProcessor.FileDialogFilter
        Get
            ' Uses the standard file-dialog form of description, bar, then pattern, so only .xlsx
            ' files are offered.
            Return "Excel Format (*.xlsx)|*.xlsx"
        End Get
    End Property

    Public ReadOnly Property FileLocation() As enumFileLocation Implements IInterCompanyDataExchangePreProcessor.FileLocation
        Get
            Return enumFileLocation.REMOTE_DEVICE
        End Get
    End Property

    ''' <summary>
    ''' oDataStream2 is never read. With no stream given, the file named in settings is opened
    ''' instead, and closed again when the call ends.
    ''' </summary>
    Public Function PreProcessData(oDataStream As StreamReader, oDataStream2 As StreamReader, ByVal SupplierCode As String) As Dictionary(Of String, XElement) Implements IInterCompanyDataExchangePreProcessor.PreProcessData
        ' Recorded before the stream is replaced, so Finally disposes only a stream opened here
        ' and leaves a caller's stream open.
        Dim OwnStream As Boolean = oDataStream Is Nothing
        If oDataStream Is Nothing Then
            ' Returns Nothing when the configured path does not exist, which leads to the "No
            ' import file!" exception below.
            Dim XLSXFile As FileStream = GetXLSXFileContents()
            If XLSXFile IsNot Nothing Then oDataStream = New StreamReader(XLSXFile)
        End If

        Try
            If oDataStream IsNot Nothing Then
                ' Dispatch uses the runtime type name of the underlying stream, uppercased on both
                ' sides, so a type named FTPDataStream matches whatever its namespace.
                Select Case oDataStream.BaseStream.GetType().Name.ToUpperInvariant()
                    Case GetType(FileStream).Name.ToUpperInvariant() ' This is the Local File Batch Process
                        ' A local file must end in .xlsx in any letter case: data.XLSX passes,
                        ' data.csv throws.
                        Dim fi As New FileInfo(DirectCast(oDataStream.BaseStream, FileStream).Name)
                        If fi.Extension.Equals(".xlsx", StringComparison.InvariantCultureIgnoreCase) Then
                            Return PreProcessStockData(oDataStream, SupplierCode)
                        Else
                            Throw New NotImplementedException("Files of extension type '{0}' are not implemented!".FormatWith(fi.Extension))
                        End If

                    ' Network and in-memory streams carry no file name, so no extension check is
                    ' made for them.
                    Case "FTPDataStream".ToUpperInvariant(), GetType(MemoryStream).Name.ToUpperInvariant()
                        Return PreProcessStockData(oDataStream, SupplierCode)

                    Case Else
                        Throw New NotImplementedException("Data Streams of type '{0}' are not implemented!".FormatWith(oDataStream.BaseStream.GetType().FullName))
                End Select
            Else
                Throw New myAppException("No import file!")
            End If
        Finally
            If OwnStream AndAlso oDataStream IsNot Nothing Then oDataStream.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the General settings and opens the configured path for reading, or returns Nothing if
    ''' the file is missing; the caller owns the stream and must dispose it.
    ''' </summary>
    Private Function GetXLSXFileContents() As FileStream
        Dim ret As FileStream = Nothing
        Dim PluginSettings As clsPluginSettings = Nothing

        Dim SettingArgs = New PluginSettingsEventArgs With {
            .SettingAction = PluginSettingsEventArgs.enumSettingAction.GET,
            .Plugin = Me,
            .SettingName = "General"
        }

        RaiseSettingAction(SettingArgs)

        ' If the handler leaves SettingValue unset, there are no stored settings and the import
        ' stops here.
        If SettingArgs.SettingValue IsNot Nothing Then
            PluginSettings = clsPluginSettings.DeserializeFromXML(SettingArgs.SettingValue)
        Else
            Throw New Exception("Could not get Settigns for this Plugin!")
        End If

        Dim Pfi As FileInfo = PluginSettings.UNCFilePath.ToFileInfo()
        If Pfi.Exists Then ret = Pfi.OpenRead()

        Return ret
    End Function

    ''' <summary>
    ''' Builds seven row sets keyed by table name. Columns are read by position: 0 is the article
    ''' number, 1 the description, 2 the category code, 3 the list price and 4 the AtDisty price.
    ''' Prices are converted with the exchange rate, then run through the matching
    ''' SellingPriceCalculation to get four selling prices and a standard cost.
    ''' </summary>
    Private Function PreProcessStockData(ByVal oDataStream As StreamReader, ByVal SupplierCode As String) As Dictionary(Of String, XElement)
        Dim PluginSettings As clsPluginSettings = Nothing

        Dim SettingArgs = New PluginSettingsEventArgs With {
            .SettingAction = PluginSettingsEventArgs.enumSettingAction.GET,
            .Plugin = Me,
            .SettingName = "General"
        }

        RaiseSettingAction(SettingArgs)

        If SettingArgs.SettingValue IsNot Nothing Then
            PluginSettings = clsPluginSettings.DeserializeFromXML(SettingArgs.SettingValue)
        Else
            Throw New Exception("Could not get Settigns for this Plugin!")
        End If

        ' The source currency from settings goes in the args so the handler knows which rate to
        ' return.
        Dim ExchangeRateArgs = New ReturnObjectEventArgs(PluginSettings.SourceCurrency)
        RaiseEvent GetExchangeRate(Me, ExchangeRateArgs)

        If ExchangeRateArgs.Cancel Then Throw New Exception("Did not get Exchange Rate for '{0}'".FormatWith(PluginSettings.SourceCurrency))

        ' Every foreign price is divided by this rate, so a zero rate makes the decimal division
        ' throw and aborts the whole run.
        Dim SCR As Decimal = DirectCast(ExchangeRateArgs.ReturnObject, Decimal)

        Dim ret As New Dictionary(Of String, XElement)(3)

        ' Rows are later read by position up to index 4, so the sheet needs at least five columns.
        Dim dt As DataTable = J2.J2ImportExport.ImportXLSX(oDataStream)

        Dim _Stocks As XElement
        Dim _WebCategories, _WebCategoryItems, _StkCat, _Brands, _ExtraData As XElement

        ' The same configured category code is stamped on every stock row and gets a single
        ' StkCateg row below.
        Dim _Category As String = PluginSettings.CategoryCode.Trim().ToUpper()
        Dim _CategoryDesc As String = PluginSettings.CategoryDescription.Trim()
        Dim _StkGroup As String = "NA"

        _Stocks = <Stocks></Stocks>
        _WebCategories = <WebCategories></WebCategories>
        _WebCategoryItems = <WebCategoryItems></WebCategoryItems>
        _StkCat = <StkCateg></StkCateg>
        _Brands = <Brands></Brands>
        _ExtraData = <ExtraData></ExtraData>

        RaiseEvent LogMessage(Me, New LogMessageEventArgs With {.Message = $"Starting Pre-Processing {dt.Rows.Count} rows."})

        ' Added once before the loop, so the category row exists even if every data row is
        ' skipped.
        _StkCat.Add(<Row InsertOnlyFieldList="SCDesc">
                            <SCCode><%= _Category %></SCCode>
                            <SCDesc><%= _CategoryDesc %></SCDesc>
                        </Row>)

        ' Counts from 1 so log messages report a readable row number; the count goes up before any
        ' check, so skipped rows are counted too.
        Dim i As Integer = 0
        For Each dr As DataRow In dt.Rows
            ' Only SyriRioException is caught per row, and such a row is skipped with its
            ' logged message. Any other exception aborts the whole run and nothing is
            ' returned. Examples are a missing calculation, an unknown price source or an
            ' unparsable GUID.
            Try
                i += 1

                If i >= 1 Then

                    ' DBNull and whitespace-only cells trim to empty, so such rows raise the
                    ' per-row SyriRioException with a warning and are skipped.
                    If dr(0).ToString().Trim().ToUpperInvariant().IsNullOrEmpty Then _
                    Throw New SyriRioException With {
                        .e = New LogMessageEventArgs With {
                            .Message = "Invalid Article Number!" & Environment.NewLine & $"Row {i} will be skipped!",
                            .Severity = LogMessageEventArgs.enumSeverity.WARNING
                        }
                    }

                    Dim ListPrice As Decimal = 0.0
                    ' Commas and dollar or euro signs are removed before parsing, so "$1,234.50"
                    ' becomes 1234.50; text that still fails to parse counts as zero and the row
                    ' is kept.
                    If Not Decimal.TryParse(dr(3).ToString().Replace(",", "").Replace("$", "").Replace("€", ""), ListPrice) Then ListPrice = 0.0

                    Dim AtDisty As Decimal = 0.0
                    If Not Decimal.TryParse(dr(4).ToString().Replace(",", "").Replace("$", "").Replace("€", ""), AtDisty) Then AtDisty = 0.0

                    ' Guid.Empty means no brand, and the StkBrand element is then left out of the
                    ' stock row.
                    Dim Brand As Guid = Guid.Empty
                    Dim _Brand As String = PluginSettings.BrandName.Trim()
                    ' BrandName comes from settings and is the same for every row. The first row
                    ' creates the only Brands row with a new GUID, and later rows read that GUID
                    ' back, so SingleOrDefault never sees two matches.
                    If Not _Brand.IsNullOrEmpty Then
                        Dim BrandRecord = (From x In _Brands.Elements("Row") _
                                           Where x.<BDescription>.Value.Equals(_Brand, StringComparison.InvariantCultureIgnoreCase)).SingleOrDefault
                        If BrandRecord Is Nothing Then
                            Brand = Guid.NewGuid
                            _Brands.Add(<Row InsertOnlyFieldList="BDescription">
                                                <BDescription><%= _Brand %></BDescription>
                                                <BUID><%= "{" & Brand.ToString() & "}" %></BUID>
                                            </Row>)
                        Else
                            Brand = Guid.Parse(BrandRecord...<BUID>.SingleOrDefault.Value)
                        End If
                    End If

                    ' Holds the UID of the category made or found in the previous pass, so the
                    ' next pass can link to it as its parent; after the loop it names the deepest
                    ' category for the web category item.
                    Dim WCBacklink As Guid? = Nothing

                    ' Pass 1 uses the configured category description as the top level; pass 2
                    ' uses the description mapped from the row's category code. For example, code
                    ' P under a configured "Imports" gives an "Imports" row and a "Hardware" row
                    ' whose WCBacklinkUID is the Imports UID.
                    For ii = 1 To 2

                        Dim _CatDesc As String = If(ii = 1, PluginSettings.CategoryDescription, GetCatDesc(dr(2).ToString.Trim.ToUpperInvariant))
                        Dim WCRow As XElement = <Row InsertOnlyFieldList="WCDescription,WCUID,WCBacklinkUID,WCStatus"></Row>

                        ' Descriptions are matched without regard to case and added only when
                        ' absent, so each appears once; a match reuses the existing UID and writes
                        ' no new row or backlink.
                        If Not _CatDesc.IsNullOrEmpty Then
                            Dim WCRec = (From x In _WebCategories.Elements _
                                         Where x.<WCDescription>.Value.Equals(_CatDesc, StringComparison.InvariantCultureIgnoreCase)).SingleOrDefault
                            If WCRec Is Nothing Then
                                WCRow.Add(<WCUID><%= "{" & Guid.NewGuid.ToString() & "}" %></WCUID>, <WCDescription><%= _CatDesc %></WCDescription>)
                                ' Only written in pass 2, because the backlink is reset for each
                                ' row and pass 1 always starts with it empty.
                                If WCBacklink.HasValue Then WCRow.Add(<WCBacklinkUID><%= "{" & WCBacklink.ToString() & "}" %></WCBacklinkUID>)

                                ' Reads back the UID just generated so the next pass, or the item
                                ' row, links to this new category.
                                WCBacklink = Guid.Parse(WCRow.Descendants("WCUID").SingleOrDefault.Value)

                                _WebCategories.Add(WCRow)
                            Else
                                WCBacklink = Guid.Parse(WCRec...<WCUID>.SingleOrDefault.Value)
                            End If
                        End If

                    Next

                    ' Picks the calculation whose name matches the trimmed category code without
                    ' regard to case, falling back to the first one with an empty name; if neither
                    ' exists, a plain exception aborts the whole import, not just this row.
                    Dim Source As SellingPriceCalculation = (From x In PluginSettings.Calculations
                                                             Where x.Name.Equals(dr(2).ToString.Trim, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
                    If Source Is Nothing Then
                        Source = (From x In PluginSettings.Calculations
                                  Where x.Name.IsNullOrEmpty()).FirstOrDefault
                        If Source Is Nothing Then Throw New Exception("There is no Calculation set for Category '{0}'".FormatWith(dr(2).ToString.Trim))
                    End If

                    ' EUL and CAS are the list and AtDisty prices in the target currency; freight
                    ' is a percentage of CAS; LANDED adds freight to EUL; standard cost marks up
                    ' CAS plus freight. Before NumRound, list 120, AtDisty 80, rate 0.8, Freight
                    ' 5, markup amount 2 and markup percent 10 give EUL 150, CAS 100, FREIGHT 5,
                    ' LANDED 155 and SC (100 + 5 + 2) * 1.1 = 117.7.
                    Dim EUL As Decimal = NumRound((ListPrice / SCR), 2)
                    Dim CAS As Decimal = NumRound((AtDisty / SCR), 2)
                    Dim FREIGHT As Decimal = NumRound(((CAS * Source.Freight) / 100), 2)
                    Dim LANDED As Decimal = NumRound((EUL + FREIGHT), 2)
                    Dim SC As Decimal = NumRound(((CAS + FREIGHT + Source.StdCostMarkupAmount) * (1 + (Source.StdCostMarkupPerc / 100))), 2)

                    Dim _CalcAmt As Decimal = 0.0

                    ' Each selling price picks its base from the same five choices; NULL gives a
                    ' base of zero, which leaves only the fixed amount and the optional freight.
                    Select Case Source.SP1CalculatedOn
                        Case SellingPriceCalculation.enumSyriRioPrice.EndUserListPrice
                            _CalcAmt = EUL
                        Case SellingPriceCalculation.enumSyriRioPrice.StdCost
                            _CalcAmt = SC
                        Case SellingPriceCalculation.enumSyriRioPrice.CostAtSupplier
                            _CalcAmt = CAS
                        Case SellingPriceCalculation.enumSyriRioPrice.LandedRRP
                            _CalcAmt = LANDED
                        Case SellingPriceCalculation.enumSyriRioPrice.NULL
                            _CalcAmt = 0.0
                        Case Else
                            Throw New Exception($"Unknow Calculation Source: '{[Enum].GetName(GetType(SellingPriceCalculation.enumSyriRioPrice), Source.SP1CalculatedOn)}'")
                    End Select

                    ' The base is raised by the percentage, then the fixed amount is added, and
                    ' the freight too if flagged. A base SC of 117.7 with 20 percent, amount 0 and
                    ' no freight gives 141.24 before NumRound.
                    Dim SP1 As Decimal = NumRound(((_CalcAmt * (1 + (Source.SellingPrice1MarkupPerc / 100))) + Source.SellingPrice1MarkupAmount + If(Source.SellingPrice1AddFreight, FREIGHT, 0D)), 4)

                    _CalcAmt = 0.0

                    ' Repeated for the second, third and fourth prices, each with its own base
                    ' choice, markup and freight flag.
                    Select Case Source.SP2CalculatedOn
                        Case SellingPriceCalculation.enumSyriRioPrice.EndUserListPrice
                            _CalcAmt = EUL
                        Case SellingPriceCalculation.enumSyriRioPrice.StdCost
                            _CalcAmt = SC
                        Case SellingPriceCalculation.enumSyriRioPrice.CostAtSupplier
                            _CalcAmt = CAS
                        Case SellingPriceCalculation.enumSyriRioPrice.LandedRRP
                            _CalcAmt = LANDED
                        Case SellingPriceCalculation.enumSyriRioPrice.NULL
                            _CalcAmt = 0.0
                        Case Else
                            Throw New Exception($"Unknow Calculation Source: '{[Enum].GetName(GetType(SellingPriceCalculation.enumSyriRioPrice), Source.SP2CalculatedOn)}'")
                    End Select

                    Dim SP2 As Decimal = NumRound(((_CalcAmt * (1 + (Source.SellingPrice2MarkupPerc / 100))) + Source.SellingPrice2MarkupAmount + If(Source.SellingPrice2AddFreight, FREIGHT, 0D)), 4)

                    _CalcAmt = 0.0

                    Select Case Source.SP3CalculatedOn
                        Case SellingPriceCalculation.enumSyriRioPrice.EndUserListPrice
                            _CalcAmt = EUL
                        Case SellingPriceCalculation.enumSyriRioPrice.StdCost
                            _CalcAmt = SC
                        Case SellingPriceCalculation.enumSyriRioPrice.CostAtSupplier
                            _CalcAmt = CAS
                        Case SellingPriceCalculation.enumSyriRioPrice.LandedRRP
                            _CalcAmt = LANDED
                        Case SellingPriceCalculation.enumSyriRioPrice.NULL
                            _CalcAmt = 0.0
                        Case Else
                            Throw New Exception($"Unknow Calculation Source: '{[Enum].GetName(GetType(SellingPriceCalculation.enumSyriRioPrice), Source.SP3CalculatedOn)}'")
                    End Select

                    Dim SP3 As Decimal = NumRound(((_CalcAmt * (1 + (Source.SellingPrice3MarkupPerc / 100))) + Source.SellingPrice3MarkupAmount + If(Source.SellingPrice3AddFreight, FREIGHT, 0D)), 4)

                    _CalcAmt = 0.0

                    Select Case Source.SP4CalculatedOn
                        Case SellingPriceCalculation.enumSyriRioPrice.EndUserListPrice
                            _CalcAmt = EUL
                        Case SellingPriceCalculation.enumSyriRioPrice.StdCost
                            _CalcAmt = SC
                        Case SellingPriceCalculation.enumSyriRioPrice.CostAtSupplier
                            _CalcAmt = CAS
                        Case SellingPriceCalculation.enumSyriRioPrice.LandedRRP
                            _CalcAmt = LANDED
                        Case SellingPriceCalculation.enumSyriRioPrice.NULL
                            _CalcAmt = 0.0
                        Case Else
                            Throw New Exception($"Unknow Calculation Source: '{[Enum].GetName(GetType(SellingPriceCalculation.enumSyriRioPrice), Source.SP4CalculatedOn)}'")
                    End Select

                    Dim SP4 As Decimal = NumRound(((_CalcAmt * (1 + (Source.SellingPrice4MarkupPerc / 100))) + Source.SellingPrice4MarkupAmount + If(Source.SellingPrice4AddFreight, FREIGHT, 0D)), 4)

                    ' Each selling price is appended only when its UpdateOnlyOnInsert flag is set;
                    ' flags on prices 1 and 3 end the list with ", StkSelling1, StkSelling3".
                    Dim InsertOnlyFieldList As String = "StkDesc, StkUnitDivisible, StkNomCOGS, StkNomIncome, StkNomAsset, StkNomWIP"

                    If Source.SellingPrice1UpdateOnlyOnInsert Then InsertOnlyFieldList &= ", StkSelling1"
                    If Source.SellingPrice2UpdateOnlyOnInsert Then InsertOnlyFieldList &= ", StkSelling2"
                    If Source.SellingPrice3UpdateOnlyOnInsert Then InsertOnlyFieldList &= ", StkSelling3"
                    If Source.SellingPrice4UpdateOnlyOnInsert Then InsertOnlyFieldList &= ", StkSelling4"


                    ' The trimmed, uppercased article number serves as both the stock code and the
                    ' supplier's code. The description is cut with Left to 40 characters, and the
                    ' protected margin is stored as a fraction, so a setting of 25 becomes 0.25.
                    Dim StkRow As XElement = <Row ImportType="Auto" InsertOnlyFieldList=<%= InsertOnlyFieldList %> FieldsNeedingTranslation="StkCode,StkCateg">
                                                     <StkCode><%= dr(0).ToString().Trim().ToUpperInvariant() %></StkCode>
                                                     <StkDesc><%= dr(1).ToString().Trim().Left(40) %></StkDesc>
                                                     <StkSelling1><%= SP1 %></StkSelling1>
                                                     <StkSelling2><%= SP2 %></StkSelling2>
                                                     <StkSelling3><%= SP3 %></StkSelling3>
                                                     <StkSelling4><%= SP4 %></StkSelling4>
                                                     <StkStdCost><%= SC %></StkStdCost>
                                                     <StkSupplier><%= SupplierCode %></StkSupplier>
                                                     <StkSupStkCode><%= dr(0).ToString().Trim().ToUpperInvariant() %></StkSupStkCode>
                                                     <StkCateg><%= _Category %></StkCateg>
                                                     <StkGroup><%= _StkGroup %></StkGroup>
                                                     <StkUnitDivisible>0</StkUnitDivisible>
                                                     <StkProtectedMargin><%= PluginSettings.DefaultProtectedMargin / 100 %></StkProtectedMargin>
                                                     <StkNomCOGS><%= PluginSettings.NominalCOGSDefault %></StkNomCOGS>
                                                     <StkNomIncome><%= PluginSettings.NominalIncomeDefault %></StkNomIncome>
                                                     <StkNomAsset><%= PluginSettings.NominalAssetDefault %></StkNomAsset>
                                                     <StkNomWIP><%= PluginSettings.NominalWIPDefault %></StkNomWIP>
                                                 </Row>

                    If Not Brand.Equals(Guid.Empty) Then
                        StkRow.Add(<StkBrand><%= "{" & Brand.ToString() & "}" %></StkBrand>)
                    End If
                    ' The short description is the supplier identifier, a colon, and the article
                    ' number cut with Left to 29 minus the identifier's length; a 3-character
                    ' identifier leaves room for 26 characters of code.
                    StkRow.Add(<StkShortDesc><%= $"{PluginSettings.SupplierIdentifier.Trim()}:{dr(0).ToString().Trim().Left(29 - PluginSettings.SupplierIdentifier.Trim().Length)}" %></StkShortDesc>)
                    _Stocks.Add(StkRow)

                    Dim _EDRow As XElement = <Row InsertOnlyFieldList="EDType, EDSubType, EDData">
                                                     <EDType>6</EDType>
                                                     <EDSubType>0</EDSubType>
                                                     <EDData><%= "{0} ({1})".FormatWith(dr(1).ToString().Trim(), dr(0).ToString().Trim()) %></EDData>
                                                 </Row>
                    ' The reference is "@S", the uppercased article number, a bar, then the type
                    ' and subtype, so article ab12 gives "@SAB12|6,0".
                    _EDRow.SetAttributeValue(XName.Get("OrigICDERefCode"), "@S{0}|{1}".FormatWith(dr(0).ToString().Trim().ToUpperInvariant(), "6,0"))
                    _ExtraData.Add(_EDRow)

                    ' Always true for rows that reach here: pass 2 maps every code, even an empty
                    ' one, to a non-empty description, so each stock row gets linked to its
                    ' deepest web category.
                    If WCBacklink.HasValue Then
                        Dim _WCIRow As New XElement("Row",
                                <WCIWCUID><%= "{" & WCBacklink.ToString() & "}" %></WCIWCUID>,
                                <WCIItemType>S</WCIItemType>,
                                <WCIItemCode><%= dr(0).ToString.Trim.ToUpperInvariant() %></WCIItemCode>)
                        _WebCategoryItems.Add(_WCIRow)
                    End If

                End If

            Catch ex As SyriRioException
                ' The skipped row's prepared warning is passed to the host unchanged, and the loop
                ' moves on to the next row.
                RaiseEvent LogMessage(Me, ex.e)
            End Try
        Next

        RaiseEvent LogMessage(Me, New LogMessageEventArgs With {.Severity = LogMessageEventArgs.enumSeverity.MESSAGE, .Message = "All records have been Pre-Processed!"})

        ' All seven sets are returned whatever the input; StockBC is always empty, and Brands
        ' holds at most one row.
        ret.Add("Stocks", _Stocks)
        ret.Add("WebCategories", _WebCategories)
        ret.Add("WebCategoryItems", _WebCategoryItems)
        ret.Add("StkCateg", _StkCat)
        ret.Add("ExtraData", _ExtraData)
        ret.Add("Brands", _Brands)
        ret.Add("StockBC", <StockBC></StockBC>)

        Return ret
    End Function

#End Region

#Region "Implementation of iJ2BasePI Interface"

    Private Sub PluginInitialized() Implements iJ2BasePI.PluginInitialized

    End Sub

    Public ReadOnly Property SortOrder As Byte Implements iJ2BasePI.SortOrder
        Get
            Return 50
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements iJ2BasePI.Enabled
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AboutAuthor As String Implements iJ2AboutPI.AboutAuthor
        Get
            Return "Northwind Software"
        End Get
    End Property

    Public ReadOnly Property AboutCopyright As String Implements iJ2AboutPI.AboutCopyright
        Get
            Return "© Northwind Software"
        End Get
    End Property

    Public ReadOnly Property AboutDescription As String Implements iJ2AboutPI.AboutDescription
        Get
            Return "SYSAREN Generic Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

    Public ReadOnly Property AboutFullName As String Implements iJ2AboutPI.AboutFullName
        Get
            Return "SYSAREN Generic Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

    Public ReadOnly Property AboutDate As Date Implements iJ2AboutPI.AboutDate
        Get
            Return Reflection.Assembly.GetExecutingAssembly().LastWriteTime()
        End Get
    End Property

    Public ReadOnly Property AboutVersion As Version Implements iJ2AboutPI.AboutVersion
        Get
            Return Reflection.Assembly.GetExecutingAssembly().AssemblyVersion()
        End Get
    End Property

    Public ReadOnly Property DLLFile As String Implements iJ2AboutPI.DLLFile
        Get
            Return New FileInfo(Reflection.Assembly.GetExecutingAssembly().Location).FullName
        End Get
    End Property

    ''' <summary>
    ''' Built on first access and reused afterwards.
    ''' </summary>
    Private _ContextMenuStrip As ContextMenuStrip = Nothing

    Public ReadOnly Property ContextMenuStrip As ContextMenuStrip Implements iJ2UIPlugIn.ContextMenuStrip
        Get
            If _ContextMenuStrip Is Nothing Then
                _ContextMenuStrip = New ContextMenuStrip()
                ' The only menu item opens EditSettings.
                _ContextMenuStrip.Items.Add("Settings", Nothing, Sub()
                                                                     EditSettings()
                                                                 End Sub)
            End If
            Return _ContextMenuStrip
        End Get
    End Property

    Public ReadOnly Property ToolTipText As String Implements iJ2UIPlugIn.ToolTipText
        Get
            Return "SYSAREN Generic Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

    Public ReadOnly Property UID As Guid Implements iJ2UIPlugIn.UID
        Get
            ' Parsed from a constant on each access, so the same value is always returned.
            Return Guid.Parse("69dbdc0e-b318-4a63-8143-ceb9314e563f")
        End Get
    End Property

    Public ReadOnly Property Logo As Image Implements iJ2UIPlugIn.Logo
        Get
            Return My.Resources.Syririo
        End Get
    End Property

    Public ReadOnly Property Name As String Implements iJ2UIPlugIn.Name
        Get
            Return "SYSAREN Generic Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

#End Region

    Public Sub ExportTransaction(ByVal xmlExportData As XElement, ByVal Reference As String) Implements IInterCompanyDataExchangePreProcessor.ExportTransaction

    End Sub

#Region "Handle Settings"

    Public Event PropertyGridSettings As CancelEventHandler Implements iJ2BaseSettingsPI.PropertyGridSettings

    Public Event SettingsAction(ByVal sender As iJ2BasePI, ByVal e As PluginSettingsEventArgs) Implements iJ2BaseSettingsPI.SettingsAction

    ''' <summary>
    ''' Start as NONE and an empty suffix until the host sets them.
    ''' </summary>
    Public Property enuSettingsType As App_Library.enumPluginSettingsType = App_Library.enumPluginSettingsType.NONE Implements iJ2BaseSettingsPI.enuSettingsType

    Public Property GetSuffixName As String = "" Implements iJ2BaseSettingsPI.GetSuffixName

    ''' <summary>
    ''' SettingsActionEvent is the backing delegate Visual Basic creates for the SettingsAction
    ''' event. Checking it turns a missing host handler into an explicit error, where a RaiseEvent
    ''' with no handler would silently do nothing and leave SettingValue unset.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As PluginSettingsEventArgs)
        If SettingsActionEvent IsNot Nothing Then
            RaiseEvent SettingsAction(Me, e)
        Else
            Throw New Exception("Event 'SettingsAction' is not handled!")
        End If
    End Sub

    ''' <summary>
    ''' Fetches the General settings, passes the deserialized object to the host's property-grid
    ''' handler as the sender, and saves it back only if the handler clears Cancel.
    ''' </summary>
    Public Sub EditSettings() Implements iJ2BaseSettingsPI.EditSettings
        Dim PluginSettings As clsPluginSettings = Nothing

        Dim SettingArgs = New PluginSettingsEventArgs With {
            .SettingAction = PluginSettingsEventArgs.enumSettingAction.GET,
            .Plugin = Me,
            .SettingName = "General"
        }

        RaiseSettingAction(SettingArgs)

        ' With no stored settings, nothing is shown or saved.
        If SettingArgs.SettingValue IsNot Nothing Then
            PluginSettings = clsPluginSettings.DeserializeFromXML(SettingArgs.SettingValue)

            ' Cancel starts True, so if there is no handler, or the handler does not confirm, the
            ' stored settings stay as they were.
            Dim PropertyGridArgs = New CancelEventArgs With {
                .Cancel = True
            }
            RaiseEvent PropertyGridSettings(PluginSettings, PropertyGridArgs)

            If Not PropertyGridArgs.Cancel Then
                ' The same args object is reused for the SET, so the setting name and plugin carry
                ' over.
                SettingArgs.SettingValue = PluginSettings.SerializeToXML
                SettingArgs.SettingAction = PluginSettingsEventArgs.enumSettingAction.SET
                RaiseSettingAction(SettingArgs)
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Maps the one-letter category code from column 2 to a web category description. Unknown codes
    ''' become "Other - " plus the uppercased code, so "q" gives "Other - Q" and the result is never
    ''' empty.
    ''' </summary>
    Private Function GetCatDesc(ByVal strCat As String) As String
        Dim RetVal As String = "??????"

        Select Case strCat.ToUpperInvariant
            Case "P"
                RetVal = "Hardware"

            Case "V"
                RetVal = "Virtual Appliances"

            Case "M"
                RetVal = "Licenses"

            Case "F"
                RetVal = "Panda"

            Case "N"
                RetVal = "NFR"

            Case "A"
                RetVal = "Accessories"

            Case "C"
                RetVal = "Cloud Products"

            Case "S"
                RetVal = "Services and Renewals"

            Case Else
                RetVal = $"Other - {strCat.ToUpperInvariant()}"
        End Select

        Return RetVal
    End Function
End Class

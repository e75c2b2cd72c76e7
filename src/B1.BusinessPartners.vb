Imports SAPbobsCOM
Imports CyroVel_Library.IXLARENData


Partial Public Module B1

#Region "Business Partners"
    ''' <summary>
    ''' Returns the CardCode of the father of the specified card
    ''' </summary>
    ''' <param name="CardCode">CardCode of the specified card</param>
    ''' <returns>CardCode of the father card</returns>
    ''' <remarks></remarks>
    Function Card_Get_FatherCard(ByVal CardCode As String) As String

        Dim BP As SAPbobsCOM.BusinessPartners = Nothing

        Try

            BP = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

            If Not BP.GetByKey(CardCode) Then
                Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            End If

            Return BP.FatherCard.Trim

        Finally
            releaseBusinessObject(BP)
        End Try

    End Function

    ''' <summary>
    ''' Get a card code by UDF
    ''' </summary>
    ''' <param name="UDF_Alias"></param>
    ''' <param name="UDF_Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Card_Get_Code_By_UDF(ByVal UDF_Alias As String, ByVal UDF_Value As String) As String

        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try

            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Only UDF_Value is escaped and compared as a Unicode literal; UDF_Alias is placed in
            ' the SQL as written and must name an OCRD column.
            Dim sqlStr As String = String.Format("Select CardCode From OCRD Where {0} = N'{1}' ", UDF_Alias, TSQL_Escape(UDF_Value))

            RecSet_DoQuery_Extended(rs, sqlStr)

            If rs.EoF Then
                Throw New Exception(String.Format(My.Resources.exNonexistentCard, UDF_Value))
            Else
                ' Only the first row is read, so when several cards share the value the one
                ' returned depends on the row order of the query.
                Return rs.Fields.Item(0).Value.ToString.Trim
            End If

        Finally
            releaseBusinessObject(rs)
        End Try

    End Function

    ''' <summary>
    ''' Given the value of a CardCode that is constant as email, this function returns the card code.
    ''' </summary>
    ''' <param name="email">The email of the business partner.</param>
    ''' <returns>The CardCode of the business partner having this email.</returns>
    Function Card_Get_Code_By_email(ByVal email As String) As String

        Dim sqlStr As String

        sqlStr = String.Format("Select CardCode From OCRD Where E_Mail = N'{0}' ", TSQL_Escape(email))

        Dim qr As New IXLAREN.B1.queryResults(sqlStr)

        ' Exactly one card must carry the e-mail; none or several both throw.
        ' Card_Get_Codes_By_email returns every match instead.
        If qr.totalRows = 0 Then
            Throw New System.Exception(String.Format("Found no Business Partner with email {0}", email))
        ElseIf qr.totalRows > 1 Then
            Throw New System.Exception(String.Format("Found {0} Business Partner with email {1}", qr.totalRows, email))
        Else
            Return qr.value(0, 0)
        End If

    End Function

    ''' <summary>
    ''' Returns every CardCode whose E_Mail equals the given address, as an array from
    ''' Run_Vector_Query.
    ''' </summary>
    Function Card_Get_Codes_By_email(ByVal email As String) As Object()

        Dim sqlStr As String

        sqlStr = String.Format("Select CardCode From OCRD Where E_Mail = N'{0}' ", TSQL_Escape(email))

        Card_Get_Codes_By_email = Run_Vector_Query(sqlStr)

    End Function

    ''' <summary>
    ''' Gets a property of a standard table of OCRD, according to Constants.BoPropertiesContants
    ''' </summary>
    ''' <param name="CardCode">The specified card.</param>
    ''' <param name="Propery_Number">The NO. of the property. In order to use the standard constants, add as reference "SAP Business One DI Objects" and use Namespace SAPbobsCOM</param>
    ''' <returns>true or false, according to the property.</returns>
    ''' <remarks></remarks>
    ''' <example></example>
    Function Card_Get_Property(ByVal CardCode As String, ByVal Propery_Number As Integer) As Boolean

        Dim BP As SAPbobsCOM.BusinessPartners = Nothing

        Try
            BP = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

            If Not BP.GetByKey(CardCode) Then
                Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            End If

            ' Properties is indexed by the property number; any value other than tYES gives False.
            Return IIf(BP.Properties(Propery_Number) = SAPbobsCOM.BoYesNoEnum.tYES, True, False)

        Finally
            ' Release Memory
            releaseBusinessObject(BP)
        End Try

    End Function

    ''' <summary>
    ''' Gets freeze info
    ''' </summary>
    ''' <param name="CardCode">The CardCode of the required BP</param>
    ''' <param name="IsFrozen">Out. True or False</param>
    ''' <param name="FrozenFrom">Out.</param>
    ''' <param name="FrozenTo">Out.</param>
    ''' <param name="FrozenRemarks">Out.</param>
    ''' <remarks></remarks>
    Sub Card_Get_Freeze_Info(ByVal CardCode As String, ByRef IsFrozen As Boolean, ByRef FrozenFrom As Date, ByRef FrozenTo As Date, ByRef FrozenRemarks As String)

        Dim BP As SAPbobsCOM.BusinessPartners = Nothing

        Try
            BP = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

            If Not BP.GetByKey(CardCode) Then
                Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            End If

            ' The out parameters are set only after the card is found; on an exception they keep
            ' the caller's values.
            IsFrozen = IIf(BP.Frozen = SAPbobsCOM.BoYesNoEnum.tYES, True, False)
            FrozenFrom = BP.FrozenFrom
            FrozenTo = BP.FrozenTo
            FrozenRemarks = BP.FrozenRemarks

        Finally
            ' Release Memory
            releaseBusinessObject(BP)
        End Try

    End Sub

    ''' <summary>
    ''' For a gived card return True if it is frozen on the required date.
    ''' </summary>
    ''' <param name="CardCode">The CardCode of the specified card</param>
    ''' <param name="Relevant_Date">The requested date.</param>
    ''' <returns> True or False</returns>
    ''' <remarks></remarks>
    Function Card_Is_Frozen(ByVal CardCode As String, ByVal Relevant_Date As Date) As Boolean

        Dim BP As SAPbobsCOM.BusinessPartners = Nothing

        Try
            BP = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

            If Not BP.GetByKey(CardCode) Then
                Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            End If

            If BP.Frozen = SAPbobsCOM.BoYesNoEnum.tNO Then
                Return False
            Else
                ' A frozen card counts as frozen only inside its FrozenFrom..FrozenTo range, so a
                ' frozen card can still return False for a date outside it.
                Return Date_Is_In_Range(BP.FrozenFrom, BP.FrozenTo, Relevant_Date)
            End If

        Finally
            ' Release Memory
            releaseBusinessObject(BP)
        End Try

    End Function

    ''' <summary>
    ''' Returns the OCRD.CardName for the given CardCode. 
    ''' Uses SQL query.
    ''' </summary>
    ''' <param name="CardCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Card_Get_Name_SQL(ByVal CardCode As String) As String

        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try

            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Dim sqlStr As String = String.Format("Select CardName From OCRD Where CardCode = N'{0}' ", TSQL_Escape(CardCode))
            RecSet_DoQuery_Extended(rs, sqlStr)

            If rs.EoF Then
                Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            Else
                Return rs.Fields.Item(0).Value.ToString.Trim
            End If

        Finally
            releaseBusinessObject(rs)
        End Try

    End Function

    ''' <summary>
    ''' Returns the OCRD.CardFName for the given CardCode.
    ''' </summary>
    ''' <param name="cardCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Card_Get_ForeignName_SQL(ByVal cardCode As String) As String

        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try

            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Dim sqlStr As String = String.Format("Select CardFName From OCRD Where CardCode = N'{0}' ", TSQL_Escape(cardCode))
            RecSet_DoQuery_Extended(rs, sqlStr)

            If rs.EoF Then
                Throw New Exception(String.Format(My.Resources.exNonexistentCard, cardCode))
            Else
                ' The foreign name is returned untrimmed, unlike the CardName lookups.
                Return rs.Fields.Item(0).Value.ToString
            End If

        Finally
            releaseBusinessObject(rs)
        End Try


    End Function

    ''' <summary>
    ''' Unfreeze a business partner
    ''' </summary>
    ''' <param name="cardCode">The code of the required BP</param>
    ''' <remarks></remarks>
    Sub Card_Unfreeze(ByVal cardCode As String)

        ' The object is created before the Try, so if creating it fails there is nothing to
        ' release.
        Dim oBP As SAPbobsCOM.BusinessPartners = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

        Try

            If Not oBP.GetByKey(cardCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentCard, cardCode))

            ' Only Frozen is changed; Valid and the freeze dates stay as they are, and a card that
            ' is not frozen is not updated at all.
            If oBP.Frozen = SAPbobsCOM.BoYesNoEnum.tYES Then

                oBP.Frozen = SAPbobsCOM.BoYesNoEnum.tNO

                ' A non-zero result from Update is turned into an exception carrying the company's
                ' last error text.
                If oBP.Update <> 0 Then Throw New Exception(CompanyLastErrorString)

            End If

        Finally
            releaseBusinessObject(oBP)
        End Try

    End Sub

    ''' <summary>
    ''' Freeze a card
    ''' </summary>
    ''' <param name="cardCode">BP code</param>
    ''' <param name="frozenFrom">Optional. Default value = 0</param>
    ''' <param name="frozenTo">Optional. Default value = 0</param>
    ''' <param name="frozenRemarks">Optional. Default value = Nothing</param>
    ''' <remarks></remarks>
    Sub Card_Freeze(ByVal cardCode As String, Optional ByVal frozenFrom As Date = #12:00:00 AM#, Optional ByVal frozenTo As Date = #12:00:00 AM#, Optional ByVal frozenRemarks As String = Nothing)

        Dim oBP As SAPbobsCOM.BusinessPartners = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

        Try

            If Not oBP.GetByKey(cardCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentCard, cardCode))

            ' A card that is already frozen is left alone: the dates and remarks passed in are
            ' ignored and no Update is made.
            If oBP.Frozen = SAPbobsCOM.BoYesNoEnum.tNO Then

                ' Freezing also marks the card as not valid, in the same Update as Frozen.
                oBP.Valid = SAPbobsCOM.BoYesNoEnum.tNO

                oBP.Frozen = SAPbobsCOM.BoYesNoEnum.tYES
                ' The default #12:00:00 AM# means "not given", so the stored FrozenFrom or
                ' FrozenTo is kept; an actual midnight on the first day of year 1 cannot be set
                ' through this parameter.
                If frozenFrom <> #12:00:00 AM# Then oBP.FrozenFrom = frozenFrom
                If frozenTo <> #12:00:00 AM# Then oBP.FrozenTo = frozenTo
                ' Nothing keeps the stored remarks, while an empty string clears them.
                If frozenRemarks IsNot Nothing Then oBP.FrozenRemarks = frozenRemarks

                If oBP.Update <> 0 Then Throw New Exception(CompanyLastErrorString)

            End If

        Finally
            releaseBusinessObject(oBP)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the business partner discount percent for a specific product. Uses PrcntDsct for special discount, and sub-group discount for component price.
    ''' </summary>
    ''' <param name="CardCode">The card code of the business partner</param>
    ''' <param name="ItemCode">The item code of the product in question</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Card_Get_Groups_Discount_Percent(ByVal CardCode As String, ByVal ItemCode As String) As Double

        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try

            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' DscntObjct decides which OSPG rows apply: "8" compares item properties, "52" the
            ' item group and "43" the manufacturer; any other value gives 0.
            Dim dispositionType As String = Card_Get_Unexposed_Property(CardCode, "DscntObjct")

            Select Case dispositionType

                Case "8"

                    Dim dispositionRelation As String = Card_Get_Unexposed_Property(CardCode, "DscntRel")

                    ' dispositionType goes into the SQL unquoted; in this branch it is always "8".
                    Dim sqlStr2 As String = String.Format("Select ObjKey, Discount From OSPG Where CardCode = N'{0}' and ObjType = {1} ", TSQL_Escape(CardCode), dispositionType)
                    RecSet_DoQuery_Extended(rs, sqlStr2)

                    ' No OSPG rows for the card gives 0 before the item is loaded.
                    If rs.RecordCount = 0 Then Return 0

                    Dim x_product_properties As ArrayList = item(ItemCode).getProperties

                    ' Any DscntRel other than L, H, A or S falls through to the final Return 0.
                    Select Case dispositionRelation
                        Case "L"
                            'Lowest
                            Dim lowest As Double = Double.MaxValue
                            ' lowest starts at Double.MaxValue so the first matched discount
                            ' always replaces it.
                            Dim ltemp As Double
                            Dim itemAttribute As Integer


                            While Not rs.EoF

                                ' ArrayList.Contains compares with Equals, so a key matches only
                                ' if the property list holds Integer values.
                                itemAttribute = CInt(rs.Fields.Item("ObjKey").Value)

                                If x_product_properties.Contains(itemAttribute) Then

                                    ltemp = CDbl(rs.Fields.Item("Discount").Value)

                                    If ltemp < lowest Then lowest = ltemp

                                End If

                                rs.MoveNext()

                            End While

                            ' When no row matched, lowest is still Double.MaxValue and the final
                            ' Return 0 is used instead. For matched 5 and 10 the result is 5.
                            If lowest < Double.MaxValue Then Return lowest

                        Case "H"

                            'Highest
                            Dim highest As Double = 0
                            ' highest starts at 0, so with no matched row, or only negative
                            ' discounts, the result is 0. For matched 5 and 10 the result is 10.
                            Dim htemp As Double
                            Dim itemAttribute As Integer

                            While Not rs.EoF

                                itemAttribute = CInt(rs.Fields.Item("ObjKey").Value)

                                If x_product_properties.Contains(itemAttribute) Then

                                    htemp = CDbl(rs.Fields.Item("Discount").Value)

                                    If htemp > highest Then highest = htemp

                                End If

                                rs.MoveNext()

                            End While

                            Return highest

                        Case "A"

                            'Average
                            Dim sumOfDiscounts As Double = 0
                            Dim numOfDiscounts As Integer = 0
                            Dim itemAttribute As Integer

                            While Not rs.EoF

                                itemAttribute = CInt(rs.Fields.Item("ObjKey").Value)

                                If x_product_properties.Contains(itemAttribute) Then

                                    sumOfDiscounts = sumOfDiscounts + CDbl(rs.Fields.Item("Discount").Value)
                                    numOfDiscounts = numOfDiscounts + 1

                                End If

                                rs.MoveNext()

                            End While

                            ' With matched discounts 10 and 20 the result is 15; with none,
                            ' numOfDiscounts stays 0 and the final Return 0 is used instead of
                            ' dividing by zero.
                            If numOfDiscounts > 0 Then Return (sumOfDiscounts / numOfDiscounts)

                        Case "S"

                            'Sum
                            Dim sumOfDiscounts As Double = 0
                            Dim itemAttribute As Integer

                            While Not rs.EoF

                                itemAttribute = CInt(rs.Fields.Item("ObjKey").Value)

                                If x_product_properties.Contains(itemAttribute) Then sumOfDiscounts = sumOfDiscounts + CDbl(rs.Fields.Item("Discount").Value)

                                rs.MoveNext()

                            End While

                            ' Matched discounts are added with no cap, e.g. 10 and 5 give 15.
                            Return sumOfDiscounts

                    End Select

                Case "52"

                    ' Only the single OSPG row for the item's group is read.
                    Dim x_itemgroup As Integer = item(ItemCode).getGroupCode

                    Dim sqlStr As String = String.Format("Select Discount From OSPG Where CardCode = N'{0}' and ObjType  = {1} and ObjKey   = {2} ", TSQL_Escape(CardCode), dispositionType, x_itemgroup)
                    RecSet_DoQuery_Extended(rs, sqlStr)

                    If rs.Fields.Count = 0 Then Return 0

                    Return CDbl(rs.Fields.Item(0).Value)

                Case "43"

                    ' Only the single OSPG row for the item's manufacturer is read.
                    Dim x_itemBrand As Integer = item(ItemCode).getManufacturer

                    Dim sqlStr As String = String.Format("Select Discount From OSPG Where CardCode = N'{0}' and ObjType  = {1} and ObjKey   = {2} ", TSQL_Escape(CardCode), dispositionType, x_itemBrand)
                    RecSet_DoQuery_Extended(rs, sqlStr)

                    If rs.Fields.Count = 0 Then Return 0

                    Return CDbl(rs.Fields.Item(0).Value)

                Case Else

                    'No group discount relation

            End Select

            Return 0

        Finally
            releaseBusinessObject(rs)
        End Try

    End Function

    ''' <summary>
    ''' Gets the Customer connction with the item from the SpecialPrices table.
    ''' </summary>
    ''' <param name="CardCode">Specify the Customer.</param>
    ''' <param name="ItemCode">Specify the Item.</param>
    ''' <param name="Price">Out parameter.</param>
    ''' <param name="Currency">Out parameter.</param>
    ''' <remarks>doesn't consider dates!</remarks>
    Sub Card_Item_Get_Special_Price(ByVal CardCode As String, ByVal ItemCode As String, ByRef Price As Double, ByRef Currency As String)

        Dim SP As SAPbobsCOM.SpecialPrices = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oSpecialPrices)

        Try

            ' The key order is item first, then card.
            If Not SP.GetByKey(ItemCode, CardCode) Then
                Throw New Exception(String.Format(My.Resources.exNonexistentSPP, CardCode, ItemCode))
            End If

            ' Only the record's own Price and Currency are read; date periods are not looked at.
            Price = SP.Price
            Currency = SP.Currency

        Finally
            releaseBusinessObject(SP)
        End Try

    End Sub

    ''' <summary>
    ''' Procadure to get the price with hirarchy from Special prices table, acording to the value date.
    ''' </summary>
    ''' <param name="ItemCode">Send an Items.ItemCode.</param>
    ''' <param name="ValueDate">Send the date you want to use.</param>
    ''' <param name="Price">Out parameter. Gives you the price as of the value date.</param>
    ''' <param name="Currency">Out parameter. Gives you the price's currency.</param>
    ''' <param name="PriceList">Send an OPLN.ListNum.</param>
    ''' <remarks></remarks>
    Sub Item_Pricelist_Get_Hirarchy_Special_Price(ByVal ItemCode As String, ByVal ValueDate As Date, ByRef Price As Double, ByRef Currency As String, ByVal PriceList As Integer)

        Dim SP As SAPbobsCOM.SpecialPrices = Nothing
        Dim priceListKey As String = Nothing

        Try

            ' The time of day is dropped so that a ValueDate with a time still matches a period
            ' ending that same day; otherwise x_Date <= Dateto would fail on the last day.
            Dim x_Date As New Date(ValueDate.Year, ValueDate.Month, ValueDate.Day)

            SP = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oSpecialPrices)
            ' The price list is used as the second key as "*" plus its number, e.g. price list 3
            ' gives "*3".
            priceListKey = "*" & PriceList.ToString
            If Not SP.GetByKey(ItemCode, priceListKey) Then
                Throw New Exception(String.Format(My.Resources.exNonexistentSPP, PriceList, ItemCode))
            ElseIf SP.SpecialPricesDataAreas.Count = 0 Then
                Throw New Exception(String.Format(My.Resources.exNonexistentSPP1, PriceList, ItemCode))
            End If

            ' Periods are checked in stored order and the first match wins, so overlapping periods
            ' resolve to the earlier line.
            For i As Integer = 0 To SP.SpecialPricesDataAreas.Count - 1
                SP.SpecialPricesDataAreas.SetCurrentLine(i)
                ' A period matches when the value date falls between DateFrom and Dateto, both
                ' ends included; the time of day was already removed from x_Date.
                If SP.SpecialPricesDataAreas.DateFrom <= x_Date AndAlso x_Date <= SP.SpecialPricesDataAreas.Dateto Then GoTo 10
                ' A period whose Dateto equals #12/30/1899# is matched from DateFrom onwards with
                ' no upper bound.
                If SP.SpecialPricesDataAreas.DateFrom <= x_Date AndAlso SP.SpecialPricesDataAreas.Dateto = #12/30/1899# Then GoTo 10
                GoTo 20
10:             Price = SP.SpecialPricesDataAreas.SpecialPrice
                Currency = SP.SpecialPricesDataAreas.PriceCurrency
                Exit Sub
20:         Next

            'if reached here - then have no matching price!
            Throw New Exception(String.Format(My.Resources.exNoSPP1forDate, PriceList, ItemCode, x_Date))

        Catch ex As Exception
            Throw ex
        Finally
            If Not SP Is Nothing Then
                releaseBusinessObject(SP)
                System.GC.Collect()
                SP = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Gets the price for a cust\item connection from the price list of the card.
    ''' </summary>
    ''' <param name="CardCode">Customer.</param>
    ''' <param name="ItemCode">Item.</param>
    ''' <param name="Price">Out parameter. Gives you the price.</param>
    ''' <param name="Currency">Out parameter. Gives you the currency.</param>
    ''' <remarks></remarks>
    Sub Card_Item_Get_Price_From_Card_PriceList(ByVal CardCode As String, ByVal ItemCode As String, ByRef Price As Double, ByRef Currency As String)

        Dim Item As SAPbobsCOM.Items = Nothing
        Dim PriceList As Integer

        Try

            ' The card's price list is read first, so a missing card throws before the item is
            ' loaded.
            PriceList = Card_Get_PriceListNum(CardCode)

            Item = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)

            'try by PL
            If Not Item.GetByKey(ItemCode) Then
                Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            End If

            For I As Integer = 0 To Item.PriceList.Count - 1
                Item.PriceList.SetCurrentLine(I)
                ' The first price list row whose number equals the card's list is used; if none
                ' matches, an exception names the card, the item and the list number.
                If Item.PriceList.PriceList = PriceList Then
                    Price = Item.PriceList.Price
                    Currency = Item.PriceList.Currency
                    Exit Sub
                End If
            Next

            Throw New Exception(String.Format(My.Resources.exNoPriceForCardandItem, CardCode, ItemCode, PriceList))

        Catch ex As Exception
            Throw ex
        Finally
            If Not Item Is Nothing Then
                releaseBusinessObject(Item)
                System.GC.Collect()
                Item = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns the PriceList.ListNum of a Customer.
    ''' </summary>
    ''' <param name="CardCode">The CardCode which contains the PriceList No.</param>
    ''' <returns>The Price List No.</returns>
    ''' <remarks></remarks>
    Function Card_Get_PriceListNum(ByVal CardCode As String) As Integer
        Dim BP As SAPbobsCOM.BusinessPartners = Nothing

        Try

            BP = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

            If Not BP.GetByKey(CardCode) Then
                Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            End If

            Card_Get_PriceListNum = BP.PriceListNum

        Finally
            'release Memory
            releaseBusinessObject(BP)
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of any business partner column
    ''' </summary>
    ''' <param name="CardCode">A business partner code</param>
    ''' <param name="SQL_Field_Name">SQL field name</param>
    ''' <returns>String</returns>
    Function Card_Get_Unexposed_Property(ByVal CardCode As String, ByVal SQL_Field_Name As String) As String
        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try

            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' SQL_Field_Name is placed in the select list as written, so it must be an OCRD column
            ' name; only CardCode is escaped.
            Dim sqlStr As String = String.Format("Select {0} From OCRD Where CardCode = N'{1}' ", SQL_Field_Name, TSQL_Escape(CardCode))
            RecSet_DoQuery_Extended(rs, sqlStr)

            If rs.EoF Then
                Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            Else
                ' The value is returned as trimmed text, so callers compare codes like "8" or "L"
                ' as strings.
                Return rs.Fields.Item(0).Value.ToString.Trim
            End If

        Finally
            releaseBusinessObject(rs)
        End Try

    End Function

    ''' <summary>
    ''' Checks the VAT status of the business partner. Returns False when liable, True when exempted or EC.
    ''' </summary>
    ''' <param name="CardCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Card_Is_VatLiable(ByVal CardCode As String) As Boolean

        Dim BP As SAPbobsCOM.BusinessPartners = Nothing

        Try

            BP = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

            If Not BP.GetByKey(CardCode) Then
                Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            End If

            Select Case BP.VatLiable
                Case SAPbobsCOM.BoVatStatus.vLiable
                    Return False
                Case SAPbobsCOM.BoVatStatus.vExempted
                    Return True
                Case SAPbobsCOM.BoVatStatus.vEC
                    Return True
            End Select

        Catch ex As Exception
            Throw ex
        Finally
            If Not BP Is Nothing Then
                releaseBusinessObject(BP)
                BP = Nothing
                System.GC.Collect()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Checks whether the specified contact person exists for the given BP
    ''' </summary>
    ''' <param name="cardCode">BP code</param>
    ''' <param name="contactPerson">The name of the contact person</param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Function Card_ContactPersonsExists(ByVal cardCode As String, ByVal contactPerson As String) As Boolean

        Dim BP As SAPbobsCOM.BusinessPartners = Nothing

        Try

            BP = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

            ' A missing card returns False here instead of throwing, unlike the phone lookup.
            If Not BP.GetByKey(cardCode) Then Return False

            For i As Integer = 0 To BP.ContactEmployees.Count - 1

                BP.ContactEmployees.SetCurrentLine(i)

                ' The first contact whose Name equals contactPerson ends the search.
                If BP.ContactEmployees.Name = contactPerson Then Return True

            Next

            Return False

        Finally
            releaseBusinessObject(BP)
        End Try

    End Function

    ''' <summary>
    ''' Gets the Contact's celfone NO
    ''' </summary>
    ''' <param name="cardCode">The BP's CardCode</param>
    ''' <param name="contactPerson">The Contact person name</param>
    ''' <returns>Phone num</returns>
    ''' <remarks></remarks>
    Function Card_GetContactPersonsPhoneNumber(ByVal cardCode As String, ByVal contactPerson As String) As String

        Dim BP As SAPbobsCOM.BusinessPartners = Nothing

        Try

            BP = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

            If Not BP.GetByKey(cardCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentCard, cardCode))

            For i As Integer = 0 To BP.ContactEmployees.Count - 1

                BP.ContactEmployees.SetCurrentLine(i)

                ' Returns the mobile phone of the first contact with that name, even when it is
                ' empty.
                If BP.ContactEmployees.Name = contactPerson Then Return BP.ContactEmployees.MobilePhone

            Next

            Throw New Exception(String.Format(My.Resources.exNonexistentContactPerson, contactPerson, cardCode))

        Finally
            releaseBusinessObject(BP)
        End Try

    End Function

    ''' <summary>
    ''' Gets the CardName of specified customer
    ''' </summary>
    ''' <param name="CardCode">The Customer's CardCode</param>
    ''' <returns>The Customer's Card Name</returns>
    ''' <remarks></remarks>
    Function Card_Get_Name(ByVal CardCode As String) As String

        Dim BP As SAPbobsCOM.BusinessPartners = Nothing

        Try

            BP = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

            If Not BP.GetByKey(CardCode) Then
                Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            End If

            Return BP.CardName

        Finally
            'release Memory
            releaseBusinessObject(BP)
        End Try

    End Function

    ''' <summary>
    ''' Returns the contact code of the BP's contact having the given cellular phone number.
    ''' </summary>
    ''' <param name="cardCode">The BP card code</param>
    ''' <param name="phoneNumber">The contact cellular phone number.</param>
    ''' <returns>Return CntctCode if found. -1 if not found.</returns>
    ''' <remarks></remarks>
    Function Card_Get_ContactCode_By_Cellular_Number(ByVal cardCode As String, ByVal phoneNumber As String) As Integer

        ' Both the card code and the phone number are escaped; the search is for an exact match on
        ' the contact's Cellolar column.
        Dim sqlStr As String = String.Format("Select T1.CntctCode From OCRD T0 Inner join OCPR T1 on T1.CardCode = T0.CardCode Where T0.CardCode = N'{0}' and T1.Cellolar = N'{1}' ", TSQL_Escape(cardCode), TSQL_Escape(phoneNumber))
        Dim obj As Object = Run_Scalar_Query(sqlStr)

        ' When the query gives Nothing the result is -1, as the summary states.
        Return If(obj Is Nothing, -1, CType(obj, Integer))

    End Function

#End Region


End Module

Imports system.Text.RegularExpressions

''' <summary>
''' Builds one rate request for up to MAX_PACKAGES records, sends it in a single call, and maps each
''' Package node of the reply back to the caller's record by position. Records that fail validation
''' stay in the array as placeholders and are not sent.
''' </summary>
Friend Class InternationalRatingClient

    Private Const TESTING_URL As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=IntlRate&XML="
    Private Const PRODUCTION_URL As String = _
        "http://production.shippingapis.com/ShippingAPI.dll?API=IntlRate&XML="

    ''' <summary>
    ''' Records past this count are dropped, not rejected. Only the first 25 are copied, and the
    ''' caller's ByRef array is replaced by that shorter copy.
    ''' </summary>
    Private Const MAX_PACKAGES As Integer = 25

    ''' <summary>
    ''' Builds the response used whenever the transaction failed. It carries the transaction error
    ''' and echoes each input's country, mail type and weight with ProcessedFlag False, so callers
    ''' still get one entry per position. An empty array gets no package entries allocated here.
    ''' </summary>
    Private Sub InitializeResponse(ByVal TransactionObject As TransactionStatus, _
                                   ByRef Response As InternationalRatingResponse, _
                                   ByVal Packages() As InternationalRatingRecord)
        Dim lclPackageCount As Integer

        Response = New InternationalRatingResponse
        Response._transactionErrorMessage = TransactionObject.TransactionErrorMessage

        'ECHO THE PACKAGES BACK AS UNPROCESSED
        If Packages.Length <> 0 Then

            ReDim Response._packages(Packages.Length - 1)

            For lclPackageCount = 0 To Packages.Length - 1
                Response._packages(lclPackageCount) = New InternationalPackage
                Response._packages(lclPackageCount).CountryName = Packages(lclPackageCount).Country
                Response._packages(lclPackageCount).MailTypeValue = Packages(lclPackageCount).MailType
                Response._packages(lclPackageCount).OuncesValue = Packages(lclPackageCount).WeightInOunces
                Response._packages(lclPackageCount).PoundsValue = Packages(lclPackageCount).WeightInPounds
                Response._packages(lclPackageCount).ProcessedFlag = False
            Next

        End If
    End Sub

    ''' <summary>
    ''' Writes the service URL followed by the request XML into RequestBuilder. FetchUspsResponse
    ''' later sends that whole text as the request URL. UseTestEnvironment picks the endpoint.
    ''' </summary>
    Private Sub GetInternationalRatingRequest(ByVal TransactionObject As TransactionStatus, _
                                              ByVal Packages() As InternationalRatingRecord, _
                                              ByVal Authorization As UserAccount, _
                                              ByRef UseTestEnvironment As Boolean)
        Dim index As Integer

        'SET REQUEST URL FOLLOWING USPS METHODOLOGY
        If UseTestEnvironment Then
            TransactionObject.RequestBuilder.Append(TESTING_URL)
        Else
            TransactionObject.RequestBuilder.Append(PRODUCTION_URL)
        End If

        'SET UP INITIAL USPS REQUEST
        TransactionObject.RequestBuilder.Append("<IntlRateRequest USERID=""" & Authorization.USPSUserID & """>" & vbCrLf)

        'ADD PACKAGES TO REQUEST DATA
        For index = 0 To Packages.Length - 1
            ' Placeholders are skipped but the ID stays the array index, so IDs can have gaps;
            ' records 0 and 2 go out as "0" and "2". The reply parser never reads these IDs and
            ' relies on reply order matching the order of valid records.
            If Packages(index).ValidityFlag Then
                TransactionObject.RequestBuilder.Append("<Package ID=""" & index.ToString & """>")
                TransactionObject.RequestBuilder.Append("<Pounds>" & Packages(index).WeightInPounds.ToString & _
                                            "</Pounds>")
                TransactionObject.RequestBuilder.Append("<Ounces>" & Packages(index).WeightInOunces.ToString & _
                                            "</Ounces>")
                TransactionObject.RequestBuilder.Append("<MailType>")
                Select Case Packages(index).MailType
                    Case USPSRatingService.MailTypes.Envelope
                        TransactionObject.RequestBuilder.Append("Envelope")
                    Case USPSRatingService.MailTypes.MatterForTheBlind
                        TransactionObject.RequestBuilder.Append("Matter for the Blind")
                    Case USPSRatingService.MailTypes.Package
                        TransactionObject.RequestBuilder.Append("Package")
                    ' Any mail type not listed above, including an unknown enum value, is sent as
                    ' postcards or aerogrammes.
                    Case Else
                        TransactionObject.RequestBuilder.Append("Postcards or Aerogrammes")
                End Select
                TransactionObject.RequestBuilder.Append("</MailType>")
                TransactionObject.RequestBuilder.Append("<Country>" & Packages(index).Country & "</Country>")
                TransactionObject.RequestBuilder.Append("</Package>")
            End If
        Next
        TransactionObject.RequestBuilder.Append("</IntlRateRequest>")

    End Sub

    ''' <summary>
    ''' Replaces Packages with a copy truncated to MAX_PACKAGES in which every position holds a
    ''' record. Returns False only when every kept position is invalid. An empty array gives 0 bad
    ''' out of 0 and so also returns False.
    ''' </summary>
    Private Function InternationalRatingDataIsCorrect(ByRef Packages() As InternationalRatingRecord) As Boolean
        Dim lclTempArray() As InternationalRatingRecord
        Dim lclPackageIndex As Integer
        Dim lclBadPackageCount As Integer = 0

        'CONFIRM THAT ONE OR MORE VALID PACKAGES ARE SENT
        'IF TOO MANY PACKAGES ARE PASSED, SI WILL ONLY PASS THE FIRST
        '  MAX NUMBER OF RECORDS
        'INCORRECT RECORDS WILL BE REPLACED BY BLANK PACKAGES WITH THE
        '   VALIDITY FLAG SET TO FALSE (WHICH WILL KEEP POSITIONAL VALIDITY ON DATA PASSED)
        'UPON RECEIPT OF RESPONSE FROM USPS - EACH SPOT WITH AN INVALID FLAG WILL RETURN 
        '   AN "INVALID RATING RECORD ERROR MESSAGE"

        'CREATE TEMPORARY ARRAY
        If Packages.Length > MAX_PACKAGES Then
            ReDim lclTempArray(MAX_PACKAGES - 1)
        Else
            ReDim lclTempArray(Packages.Length - 1)
        End If

        'COPY ALL VALID PACKAGES BY INDEX
        'CONVERT OFFENDING RECORDS TO EMPTY PACKAGES
        For lclPackageIndex = 0 To lclTempArray.Length - 1

            ' A missing record, or one with no country, becomes a blank placeholder with
            ' ValidityFlag False, so the later records keep their index.
            If IsNothing(Packages(lclPackageIndex)) OrElse Not (Packages(lclPackageIndex).HasCountry) Then

                lclTempArray(lclPackageIndex) = New InternationalRatingRecord
                lclTempArray(lclPackageIndex).ValidityFlag = False
                lclBadPackageCount += 1

            Else

                ' NormalizeCountry and the flag are applied to what Clone returns, not to the
                ' caller's original object.
                lclTempArray(lclPackageIndex) = _
                    CType(Packages(lclPackageIndex).Clone, InternationalRatingRecord)
                lclTempArray(lclPackageIndex).NormalizeCountry()
                lclTempArray(lclPackageIndex).ValidityFlag = True

            End If

        Next

        'SET THE INITIAL ARRAY TO THE COPIED ARRAY
        Packages = lclTempArray

        'CONFIRM THE EXISTENCE OF VALID RECORDS
        If lclBadPackageCount = lclTempArray.Length Then
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' A Nothing array is turned into an empty one so later code can read Packages.Length. It then
    ''' reports failure.
    ''' </summary>
    Private Function ValidateData(ByRef Packages() As InternationalRatingRecord) As _
                         Boolean
        'ECHOES FAILED VALIDATION -THUS BAD DATA WILL CAUSE A FAILURE

        If IsNothing(Packages) Then
            ReDim Packages(-1)
            Return False
        End If

        'VALIDATE INPUTTED DATA
        Return InternationalRatingDataIsCorrect(Packages)

    End Function
    ''' <summary>
    ''' Steps run in this order: licence check, record validation, user ID, unlock check, then the
    ''' web call. Once IsError is set, each later step is skipped. Packages is ByRef, so on return
    ''' the caller holds the truncated, placeholder-filled copy. A response object is always
    ''' returned.
    ''' </summary>
    Friend Function RequestInternationalRates(ByVal Authorization As UserAccount, _
                                              ByRef Packages() As InternationalRatingRecord, _
                                              ByVal License As LicenseManager, _
                                              ByVal UseTestEnvironment As Boolean) As _
                                              InternationalRatingResponse

        'ISSUES THE VALIDATION SEQUENCE AND PRODUCES THE RATING RESPONSE
        Dim lclResponse As InternationalRatingResponse = Nothing
        Dim TransactionObject As TransactionStatus = New TransactionStatus

        ' Runs first, even when the records turn out to be invalid.
        License.PeriodicValidate()

        'VERIFY THE VALIDITY OF DATA PASSED TO SI
        If Not (ValidateData(Packages)) Then
            TransactionObject.IsError = True
            TransactionObject.TransactionErrorMessage = "INVALID RATING RECORD(S) DETECTED"
        Else

            If Not (Authorization.ValidateUserId(TransactionObject.TransactionErrorMessage)) Then
                TransactionObject.IsError = True
            ElseIf Not (License.IsDLLUnlocked) Then
                TransactionObject.IsError = True
                TransactionObject.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"

            Else

                'SETS UP TO PROCESS THE REQUEST
                GetInternationalRatingRequest(TransactionObject, Packages, Authorization, UseTestEnvironment)

                'Now PROCESS (IN ONE SHOT PATH) THE REQUEST AND GET THE
                'RESPONSE FROM USPS
                FetchUspsResponse(TransactionObject)

                'CHECK THE RESPONSE FOR A GENERAL ERROR
                CheckForErrorResponse(TransactionObject)
                'Return to the user - if no error - convert the records to the response object
                GetInternationalRatingResponse(Packages, TransactionObject, lclResponse)

            End If

        End If

        ' Any failure, including one while parsing a reply that did arrive, discards partial
        ' results and echoes the inputs instead.
        If TransactionObject.IsError Then
            InitializeResponse(TransactionObject, lclResponse, Packages)
        Else
            ' lclResponse is set here, because with no error GetInternationalRatingResponse has
            ' built it.
            lclResponse._transactionSuccessful = True
        End If

        'ADD THE REQUEST AND RESPONSE PROPERTIES
        lclResponse._requestXml = TransactionObject.RequestBuilder.ToString
        ' After a communication failure XMLResponse is an empty document, so this is "".
        lclResponse._responseXml = TransactionObject.XMLResponse.OuterXml

        'RETURN THE RATING RESPONSE OBJECT 
        Return lclResponse

    End Function

    ''' <summary>
    ''' Pairs the i-th valid record with the i-th Package node of the reply, counting only valid
    ''' records. Placeholders get an error entry and use up no node. Any exception sets IsError, and
    ''' the caller then discards the whole result. Examples are fewer nodes than valid records, so
    ''' that Item returns Nothing, or a value Decimal.Parse cannot convert.
    ''' </summary>
    Private Sub GetInternationalRatingResponse(ByVal Packages() As InternationalRatingRecord, _
                                               ByVal TransactionObject As TransactionStatus, _
                                               ByRef Response As InternationalRatingResponse)
        Dim lclResponseNode As Xml.XmlNode
        Dim lclPackageNodes As Xml.XmlNodeList
        Dim lclServicesNodes As Xml.XmlNodeList
        Dim lclPackageCount As Integer
        Dim lclDetailCount As Integer
        Dim lclPackageDataElementIndex As Integer = 0

        If Not (TransactionObject.IsError) Then

            'CONVERT RESPONSE DATA TO STRUCTURED RESPONSE

            Try

                Response = New InternationalRatingResponse

                ReDim Response._packages(Packages.Length - 1)

                lclPackageNodes = TransactionObject.XMLResponse.SelectNodes("//IntlRateResponse/Package")


                For lclPackageCount = 0 To Packages.Length - 1

                    Response._packages(lclPackageCount) = New InternationalPackage

                    'THIS BLOCK DETERMINES IF THE RECORD WAS NOT SUBMITTED TO USPS 
                    '   PRIMARILY DUE TO BEING DETECTED AS BAD DATA
                    'IF INVALID, ASSIGN AN ERROR AND MOVE ON
                    If Not (Packages(lclPackageCount).ValidityFlag) Then

                        Response._packages(lclPackageCount).PackageErrorText = "INVALID RATING INFORMATION"
                        Response._packages(lclPackageCount).ProcessedFlag = False

                    Else

                        'OTHERWISE GET THE NODE FROM THE USPS RESPONSE 
                        lclResponseNode = lclPackageNodes.Item(lclPackageDataElementIndex)
                        ' Advances only for valid records, matching how the request skipped
                        ' placeholders.
                        lclPackageDataElementIndex += 1


                        'THIS BLOCK HANDLES ANY ERRORS RECEIVED FROM USPS
                        'IF AN ERROR IS RECEIVED, ASSIGN IT AND MOVE ON
                        If lclResponseNode.SelectNodes("./Error/Description").Count <> 0 Then

                            ' A per-package error marks only this entry as unprocessed. The other
                            ' packages and the transaction still succeed.
                            Response._packages(lclPackageCount).PackageErrorText = _
                                UnescapeXml(lclResponseNode.SelectSingleNode("./Error/Description").InnerText)
                            Response._packages(lclPackageCount).ProcessedFlag = False

                            Response._packages(lclPackageCount).CountryName = Packages(lclPackageCount).Country
                            Response._packages(lclPackageCount).MailTypeValue = Packages(lclPackageCount).MailType
                            Response._packages(lclPackageCount).OuncesValue = Packages(lclPackageCount).WeightInOunces
                            Response._packages(lclPackageCount).PoundsValue = Packages(lclPackageCount).WeightInPounds


                        Else

                            ' Each text section is optional. Absent ones keep the "" default from
                            ' InternationalPackage.
                            If lclResponseNode.SelectNodes("./Prohibitions").Count <> 0 Then
                                Response._packages(lclPackageCount).ProhibitionsText = _
                                    UnescapeXml(lclResponseNode.SelectSingleNode("./Prohibitions").InnerText)
                            End If

                            If lclResponseNode.SelectNodes("./Restrictions").Count <> 0 Then
                                Response._packages(lclPackageCount).RestrictionsText = _
                                    UnescapeXml(lclResponseNode.SelectSingleNode("./Restrictions").InnerText)
                            End If

                            If lclResponseNode.SelectNodes("./Observations").Count <> 0 Then
                                Response._packages(lclPackageCount).ObservationsText = _
                                    UnescapeXml(lclResponseNode.SelectSingleNode("./Observations").InnerText)
                            End If

                            If lclResponseNode.SelectNodes("./CustomsForms").Count <> 0 Then
                                Response._packages(lclPackageCount).CustomFormsText = _
                                    UnescapeXml(lclResponseNode.SelectSingleNode("./CustomsForms").InnerText)
                            End If

                            If lclResponseNode.SelectNodes("./ExpressMail").Count <> 0 Then
                                Response._packages(lclPackageCount).ExpressMailText = _
                                    UnescapeXml(lclResponseNode.SelectSingleNode("./ExpressMail").InnerText)
                            End If

                            If lclResponseNode.SelectNodes("./AreasServed").Count <> 0 Then
                                Response._packages(lclPackageCount).AreasServedText = _
                                    UnescapeXml(lclResponseNode.SelectSingleNode("./AreasServed").InnerText)
                            End If

                            ' CountryName is not copied from the input on this path. It is filled
                            ' from a Service node's Country below, so a package with no Service
                            ' nodes keeps an empty country.
                            Response._packages(lclPackageCount).MailTypeValue = Packages(lclPackageCount).MailType
                            Response._packages(lclPackageCount).OuncesValue = Packages(lclPackageCount).WeightInOunces
                            Response._packages(lclPackageCount).PoundsValue = Packages(lclPackageCount).WeightInPounds

                            'HANDLE CONVERSION OF SERVICES TO OBJECT NODES
                            lclServicesNodes = lclResponseNode.SelectNodes("./Service")

                            ' With no Service nodes RatingDetailList keeps its default empty array
                            ' and the loop runs zero times.
                            If lclServicesNodes.Count <> 0 Then
                                ReDim Response._packages(lclPackageCount).RatingDetailList(lclServicesNodes.Count - 1)
                            End If

                            For lclDetailCount = 0 To lclServicesNodes.Count - 1

                                ' lclResponseNode is reused for the Service node; the package node
                                ' is not read again after this.
                                lclResponseNode = lclServicesNodes.Item(lclDetailCount)
                                Response._packages(lclPackageCount).RatingDetailList(lclDetailCount) = New InternationalRatingDetail

                                ' Only the first Service that carries a Country sets the name;
                                ' later ones are ignored.
                                If Response._packages(lclPackageCount).CountryName = "" Then
                                    If lclResponseNode.SelectNodes("./Country").Count <> 0 Then
                                        Response._packages(lclPackageCount).CountryName = lclResponseNode.SelectSingleNode("./Country").InnerText.Trim
                                    End If
                                End If

                                ' A Postage value Decimal.Parse cannot convert throws and fails the
                                ' whole transaction through the Catch below.
                                If lclResponseNode.SelectNodes("./Postage").Count <> 0 Then
                                    Response._packages(lclPackageCount).RatingDetailList(lclDetailCount).PostageValue = _
                                        Decimal.Parse(lclResponseNode.SelectSingleNode("./Postage").InnerText.Trim, Globalization.CultureInfo.InvariantCulture)
                                End If

                                If lclResponseNode.SelectNodes("./SvcCommitments").Count <> 0 Then
                                    Response._packages(lclPackageCount).RatingDetailList(lclDetailCount).ServiceCommitmentsText = _
                                        UnescapeXml(lclResponseNode.SelectSingleNode("./SvcCommitments").InnerText.Trim)
                                End If

                                If lclResponseNode.SelectNodes("./SvcDescription").Count <> 0 Then
                                    Response._packages(lclPackageCount).RatingDetailList(lclDetailCount).ServiceDescriptionText = _
                                        UnescapeXml(lclResponseNode.SelectSingleNode("./SvcDescription").InnerText.Trim)
                                End If

                                If lclResponseNode.SelectNodes("./MaxDimensions").Count <> 0 Then
                                    Response._packages(lclPackageCount).RatingDetailList(lclDetailCount).MaxDimensionsText = _
                                        UnescapeXml(lclResponseNode.SelectSingleNode("./MaxDimensions").InnerText.Trim)
                                End If

                                If lclResponseNode.SelectNodes("./MaxWeight").Count <> 0 Then
                                    Response._packages(lclPackageCount).RatingDetailList(lclDetailCount).MaxWeightValue = _
                                        Decimal.Parse(lclResponseNode.SelectSingleNode("./MaxWeight").InnerText.Trim, Globalization.CultureInfo.InvariantCulture)
                                End If

                            Next

                        End If

                    End If

                Next


            Catch lclException As Exception

                'HANDLE ANY ERROR DURING CONVERSION
                TransactionObject.IsError = True
                TransactionObject.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM " & _
                                                             "USPS"

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Detects a reply that rejected the whole request. "./Error" from the document node matches
    ''' only a root element named Error, not Error inside a Package. Does nothing if an earlier step
    ''' already failed.
    ''' </summary>
    Private Sub CheckForErrorResponse(ByVal TransactionObject As TransactionStatus)
        If Not (TransactionObject.IsError) Then
            If TransactionObject.XMLResponse.SelectNodes("./Error").Count <> 0 Then

                TransactionObject.IsError = True

                If TransactionObject.XMLResponse.SelectNodes("./Error/Description").Count = 0 Then
                    TransactionObject.TransactionErrorMessage = "THERE WAS AN ERROR, BUT NO DESCRIPTION CAN BE" & _
                                                                " FOUND"
                Else
                    ' The description is stored as received, without UnescapeXml.
                    TransactionObject.TransactionErrorMessage = _
                        TransactionObject.XMLResponse.SelectSingleNode("./Error/Description").InnerText
                End If


            End If
        End If

    End Sub


End Class

Imports System.Xml

#Region " Internal Classes "
''' ---------------------------------------------------------------------------------------------------------------
''' <summary>
''' Contains the request/response handlers for retrieving rates for the lower 48 United States and possessions
''' </summary>
''' ---------------------------------------------------------------------------------------------------------------
Friend Class RateRequestProcessor
#End Region

#Region " Constants "
	Private Const c_strTestURL As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=RateV2&XML="
	Private Const c_strProdURL As String = "http://production.shippingapis.com/ShippingAPI.dll?API=RateV2&XML="
	Private Const c_intMaxRecords As Integer = 25
#End Region

#Region " Constructors "
	''' ---------------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Instantiates the RateRequestProcessor object
	''' </summary>
	''' ---------------------------------------------------------------------------------------------------------------
	Public Sub New()

	End Sub
#End Region

#Region " Public Methods "
	''' ---------------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Retrieves domestic postage rates from the USPS XML API
	''' </summary>
	''' <param name="objUSPSApp">The UserAccount object containing the user ID</param>
	''' <param name="arrRatingRecords">A copy of the array of DomesticRatingRecord objects to process</param>
	''' <param name="objUnlocker">The LicenseManager object</param>
	''' <param name="blnTestMode">Processes in test mode</param>
	''' <returns>DomesticRatingResponse object containing the rating response from the USPS Web site</returns>
	''' ---------------------------------------------------------------------------------------------------------------
	Friend Function GetDomesticRates(ByVal objUSPSApp As UserAccount, ByRef arrRatingRecords As DomesticRatingRecord(), _
	 ByVal objUnlocker As LicenseManager, ByVal blnTestMode As Boolean) As DomesticRatingResponse
		Dim objResponse As DomesticRatingResponse
		Dim objTransactionData As New TransactionStatus
		objUnlocker.PeriodicValidate()

		' ValidateRatingRecords takes the array ByRef and replaces it with the trimmed working
		' array. Because this method's parameter is ByRef too, the caller's variable ends up
		' pointing at that array as well.
		If Not Me.ValidateRatingRecords(arrRatingRecords) Then
			objTransactionData.IsError = True
			objTransactionData.TransactionErrorMessage = "INVALID RATING RECORD(S) DETECTED"
		Else
			' No message is set here. Whatever ValidateUserId leaves in
			' TransactionErrorMessage becomes the error text.
			If Not objUSPSApp.ValidateUserId(objTransactionData.TransactionErrorMessage) Then
				objTransactionData.IsError = True
			ElseIf Not objUnlocker.IsDLLUnlocked Then
				objTransactionData.IsError = True
				objTransactionData.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
			Else

				' Each step after the fetch checks IsError first. A top-level Error found by
				' GetUSPSResponseFault therefore stops ExtractResponse from running.
				Me.BuildRequestString(objTransactionData, arrRatingRecords, objUSPSApp, blnTestMode)
				ShippingUtilities.FetchUspsResponse(objTransactionData)
				Me.GetUSPSResponseFault(objTransactionData)
				Me.ExtractResponse(arrRatingRecords, objTransactionData, objResponse)
			End If
		End If

		If objTransactionData.IsError Then
			' LoadError builds a new response object, so any packages already extracted before
			' a failure are discarded.
			Me.LoadError(objTransactionData, objResponse, arrRatingRecords)
		Else
			objResponse.SuccessFlag = True
		End If

		' Assign transactional data
		objResponse.RequestXmlText = objTransactionData.RequestBuilder.ToString
		objResponse.ResponseXmlText = objTransactionData.XMLResponse.OuterXml
		Return objResponse

	End Function
#End Region

#Region " Private Methods "
	''' ---------------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Populates the base response object when an error condition is encountered
	''' </summary>
	''' <param name="objTransactionData">The completed transaction data object</param>
	''' <param name="objResponse">A reference pointer to the error response object</param>
	''' <param name="arrRatingRecords">The array of rating records to process</param>
	''' ---------------------------------------------------------------------------------------------------------------
	Private Sub LoadError(ByVal objTransactionData As TransactionStatus, ByRef objResponse As DomesticRatingResponse, _
	 ByVal arrRatingRecords As DomesticRatingRecord())
		objResponse = New DomesticRatingResponse

		' Assign any error information
		objResponse.TransactionErrorText = objTransactionData.TransactionErrorMessage

		' Assign an empty array of package objects that contain the UID sent
		' This is necessary to ensure that other modules do not throw IndexOutOfRange
		' exceptions. 
		If arrRatingRecords.Length <> 0 Then
			' There is one Package per trimmed record, placeholders included, so callers can
			' index the list the same way they indexed their records.
			ReDim objResponse.PackageList(arrRatingRecords.Length - 1)

			For i As Integer = 0 To arrRatingRecords.Length - 1
				objResponse.PackageList(i) = New Package
				objResponse.PackageList(i)._ratingData = arrRatingRecords(i).RatingData.Clone
				objResponse.PackageList(i)._processedSuccessfully = False
			Next
		End If


	End Sub

	''' ---------------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Builds the request string to send to the USPS
	''' </summary>
	''' <param name="objTransactionData">The unique transaction object containing the request</param>
	''' <param name="arrRatingRecords">The array of rating recordsto process</param>
	''' <param name="objUSPSApp">The UserAccount object containing the user ID</param>
	''' <param name="blnTestMode">Processes in test mode</param>
	''' ---------------------------------------------------------------------------------------------------------------
	Private Sub BuildRequestString(ByVal objTransactionData As TransactionStatus, ByVal arrRatingRecords As DomesticRatingRecord(), _
	 ByVal objUSPSApp As UserAccount, ByRef blnTestMode As Boolean)

		' Select the server
		If blnTestMode Then
			' The request XML is appended straight after the XML= parameter, so the builder
			' ends up holding the full request URL.
			objTransactionData.RequestBuilder.Append(c_strTestURL)
		Else
			objTransactionData.RequestBuilder.Append(c_strProdURL)
		End If

		' Add the header
		objTransactionData.RequestBuilder.Append("<RateV2Request USERID=" & Chr(34) & objUSPSApp.USPSUserID & Chr(34) & ">" & vbNewLine)

		' Add the packages 
		For i As Integer = 0 To arrRatingRecords.Length - 1
			' Placeholder records with ValidityFlag False are left out of the request
			' entirely. That keeps the count of Package nodes equal to the count of valid
			' records, which the positional matching in ExtractResponse depends on.
			If arrRatingRecords(i).ValidityFlag Then
				' The ID is the index in the trimmed array, so it has gaps where placeholder
				' records were skipped. For example, if records 0 and 2 are valid, the IDs
				' sent are "0" and "2". ExtractResponse never reads this ID back.
				objTransactionData.RequestBuilder.Append("<Package ID=" & Chr(34) & CStr(i) & Chr(34) & ">")
				Select Case arrRatingRecords(i).Service
					Case USPSRatingService.Services.FirstClassMail
						objTransactionData.RequestBuilder.Append("<Service>FIRST CLASS</Service>")
					Case USPSRatingService.Services.PriorityMail
						objTransactionData.RequestBuilder.Append("<Service>PRIORITY</Service>")
					Case USPSRatingService.Services.ExpressMail
						objTransactionData.RequestBuilder.Append("<Service>EXPRESS</Service>")
					Case USPSRatingService.Services.BoundPrintedMatter
						objTransactionData.RequestBuilder.Append("<Service>BPM</Service>")
					Case USPSRatingService.Services.LibraryMail
						objTransactionData.RequestBuilder.Append("<Service>LIBRARY</Service>")
					Case USPSRatingService.Services.MediaMail
						objTransactionData.RequestBuilder.Append("<Service>MEDIA</Service>")
					Case USPSRatingService.Services.ParcelPost
						objTransactionData.RequestBuilder.Append("<Service>PARCEL</Service>")
					' This covers Services.All and any value not listed above.
					Case Else
						objTransactionData.RequestBuilder.Append("<Service>ALL</Service>")
				End Select
				objTransactionData.RequestBuilder.Append("<ZipOrigination>" & arrRatingRecords(i).ShipFromZip & "</ZipOrigination>")
				objTransactionData.RequestBuilder.Append("<ZipDestination>" & arrRatingRecords(i).ConsigneeZip & "</ZipDestination>")
				objTransactionData.RequestBuilder.Append("<Pounds>" & CStr(arrRatingRecords(i).WeightInPounds) & "</Pounds>")
				objTransactionData.RequestBuilder.Append("<Ounces>" & CStr(arrRatingRecords(i).WeightInOunces) & "</Ounces>")
				' Only the two flat-rate types produce a Container element. Any other
				' container type omits the element.
				Select Case arrRatingRecords(i).ContainerType
					Case USPSRatingService.ContainerTypes.FlatRateBox
						objTransactionData.RequestBuilder.Append("<Container>Flat Rate Box</Container>")
					Case USPSRatingService.ContainerTypes.FlatRateEnvelope
						objTransactionData.RequestBuilder.Append("<Container>Flat Rate Envelope</Container>")
				End Select
				objTransactionData.RequestBuilder.Append("<Size>" & arrRatingRecords(i).PackageSize.ToString & "</Size>")
				' Machinable is sent only for All or ParcelPost requests, as the upper-cased
				' text of MachinableFlag.
				If arrRatingRecords(i).Service = USPSRatingService.Services.All OrElse _
				 arrRatingRecords(i).Service = USPSRatingService.Services.ParcelPost Then
					objTransactionData.RequestBuilder.Append("<Machinable>" & arrRatingRecords(i).MachinableFlag.ToString.ToUpper & "</Machinable>")
				End If
				objTransactionData.RequestBuilder.Append("</Package>")
			End If
		Next
		objTransactionData.RequestBuilder.Append("</RateV2Request>")

	End Sub

	''' ---------------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Copies the original array of DomesticRatingRecord objects to an array of DomesticRatingRecord objects
	''' sized to the maximum records allowed by the USPS for the XML rating API
	''' </summary>
	''' <param name="arrRatingRecords">The array of DomesticRatingRecord objects</param>
	''' <returns>Boolean indicating validity of at least one rating record</returns>
	''' ---------------------------------------------------------------------------------------------------------------
	Private Function CopyArray(ByRef arrRatingRecords As DomesticRatingRecord()) As Boolean
		Dim invalidRecordCount As Integer = 0

		' Check to see if the # of dimensions of the array exceeds the maximum allowed
		' If so, truncate the array after the limit
		Dim arrWorkingCopy As DomesticRatingRecord()
		' At most 25 records are kept. With 30 records, indices 0 to 24 are kept and 25 to 29
		' are dropped without any error.
		If arrRatingRecords.Length > c_intMaxRecords Then
			ReDim arrWorkingCopy(c_intMaxRecords - 1)
		Else
			' A zero-length input gives ReDim(-1), an empty array. The loop then never runs,
			' and the function returns False because 0 equals 0.
			ReDim arrWorkingCopy(arrRatingRecords.Length - 1)
		End If

		' Copy the array over, up to the max allowed so that there are
		' no empty array records
		For i As Integer = 0 To arrWorkingCopy.Length - 1
			' Nothing or non-ratable entries become placeholders rather than being removed.
			' This keeps every index lined up with the caller's original positions.
			If IsNothing(arrRatingRecords(i)) OrElse Not arrRatingRecords(i).IsRatable Then
				arrWorkingCopy(i) = New DomesticRatingRecord
				arrWorkingCopy(i).ValidityFlag = False
				invalidRecordCount += 1
			Else
				arrWorkingCopy(i) = arrRatingRecords(i).CloneRecord
				arrWorkingCopy(i).NormalizeZips()
				arrWorkingCopy(i).ValidityFlag = True
			End If
		Next

		' Reset the array to the trimmed array
		arrRatingRecords = arrWorkingCopy
		' Returns True only if at least one record is valid. For example, 3 records that are
		' all invalid give a count of 3, which equals the length of 3, so the result is False.
		Return Not (invalidRecordCount = arrWorkingCopy.Length)

	End Function

	''' ---------------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Performs basic sanity checks on the rating records prior to calling the web site
	''' </summary>
	''' <param name="arrRatingRecords">An array of DomesticRatingRecord objects containing
	''' parameters used to retrieve the domestic rates</param>
	''' <returns>Boolean indicating validity of at least one rating record</returns>
	''' ---------------------------------------------------------------------------------------------------------------
	Private Function ValidateRatingRecords(ByRef arrRatingRecords As DomesticRatingRecord()) As Boolean

		If IsNothing(arrRatingRecords) Then
			' An empty array rather than Nothing lets LoadError read Length safely on this
			' path.
			ReDim arrRatingRecords(-1)
			Return False
		Else
			Return Me.CopyArray(arrRatingRecords)
		End If

	End Function

	''' ---------------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Extracts the rating response from the USPS Web site
	''' </summary>
	''' <param name="arrRatingRecords">The array of rating records to process</param>
	''' <param name="objTransactionData">The unique transaction object containing the request</param>
	''' <param name="objResponse">The response object to populate</param>
	''' ---------------------------------------------------------------------------------------------------------------
	Private Sub ExtractResponse(ByVal arrRatingRecords As DomesticRatingRecord(), ByVal objTransactionData As TransactionStatus, _
	 ByRef objResponse As DomesticRatingResponse)

		Dim intRateRespCounter As Integer = 0
		' If an earlier step has already failed, objResponse is left unassigned and LoadError
		' builds the response instead.
		If Not objTransactionData.IsError Then
			Try
				Dim nodPack As XmlNode

				' At this point we've just got a block of rates
				' Parse them out here to put them back into 
				' the classes that we set aside earlier
				'
				' First copy the array over into the response object
				objResponse = New DomesticRatingResponse
				ReDim objResponse.PackageList(arrRatingRecords.Length - 1)

				' You will have to search and replace any packages that
				' that errored out with information from the USPS 
				Dim objNodeList As XmlNodeList = objTransactionData.XMLResponse.SelectNodes("//RateV2Response/Package")
				For i As Integer = 0 To arrRatingRecords.Length - 1
					objResponse.PackageList(i) = New Package
					If Not arrRatingRecords(i).ValidityFlag Then
						objResponse.PackageList(i)._errorMessage = "INVALID RATING INFORMATION"
						objResponse.PackageList(i)._processedSuccessfully = False
					Else
						' Responses are matched by position, not by Package ID. The Nth
						' Package node in the response is taken as the answer for the Nth
						' valid record sent. If there are fewer nodes than valid records, Item
						' returns Nothing. The next SelectNodes call then throws, and the
						' catch below fails the whole transaction.
						nodPack = objNodeList.Item(intRateRespCounter)
						intRateRespCounter = intRateRespCounter + 1
						' Test for error
						If nodPack.SelectNodes("./Error/Description").Count <> 0 Then
							objResponse.PackageList(i)._errorMessage = ShippingUtilities.UnescapeXml(nodPack.SelectSingleNode("./Error/Description").InnerText)
							objResponse.PackageList(i)._processedSuccessfully = False

							' Get the originating package information back from the response
							' since the error has occurred
							objResponse.PackageList(i)._ratingData = arrRatingRecords(i).RatingData.Clone
						Else
							' Populate original values
							' Origin ZIP
							If nodPack.SelectNodes("./ZipOrigination").Count <> 0 Then
								objResponse.PackageList(i)._ratingData.ShipFromZip = _
								 ShippingUtilities.UnescapeXml(nodPack.SelectSingleNode("./ZipOrigination").InnerText)
							End If

							' Destination ZIP
							If nodPack.SelectNodes("./ZipDestination").Count <> 0 Then
								objResponse.PackageList(i)._ratingData.ConsigneeZip = _
								ShippingUtilities.UnescapeXml(nodPack.SelectSingleNode("./ZipDestination").InnerText)
							End If

							' Weight in pounds
							If nodPack.SelectNodes("./Pounds").Count <> 0 Then
								' A non-numeric value makes CInt throw. The catch then marks
								' the whole transaction as failed, not just this package.
								objResponse.PackageList(i)._ratingData.WeightInPounds = _
								 CInt(nodPack.SelectSingleNode("./Pounds").InnerText)
							End If

							' Weight in ounces
							If nodPack.SelectNodes("./Ounces").Count <> 0 Then
								objResponse.PackageList(i)._ratingData.WeightInOunces = _
								CInt(nodPack.SelectSingleNode("./Ounces").InnerText)
							End If

							' Zone
							If nodPack.SelectNodes("./Zone").Count <> 0 Then
								Dim strZone As String = nodPack.SelectSingleNode("./Zone").InnerText
								' The zone may be a comma-separated list, and only the first
								' entry is kept. For example, "4,5" gives 4.
								If strZone.IndexOfAny(",".ToCharArray) >= 0 Then
									objResponse.PackageList(i)._zone = CInt(strZone.Split(",".ToCharArray)(0))
								Else
									objResponse.PackageList(i)._zone = CInt(strZone)
								End If
							End If

							' Machinable
							If nodPack.SelectNodes("./Machinable").Count <> 0 Then
								objResponse.PackageList(i)._ratingData.MachinableFlag = _
								CBool(nodPack.SelectSingleNode("./Machinable").InnerText)
							End If

							' We know which container type we sent to them so reload it
							objResponse.PackageList(i)._ratingData.ContainerType = _
							 arrRatingRecords(i).RatingData.ContainerType

							' We know which service type we sent to them so reload it
							objResponse.PackageList(i)._ratingData.Service = _
							 arrRatingRecords(i).RatingData.Service

							' We know which package size we sent to them so reload it
							objResponse.PackageList(i)._ratingData.PackageSize = _
							 arrRatingRecords(i).RatingData.PackageSize

							' Now pull out the individual calculations themselves
							Dim objPostageList As XmlNodeList = nodPack.SelectNodes("./Postage")
							' When there are no Postage nodes, _ratingDetails is never sized
							' here.
							If objPostageList.Count <> 0 Then
								ReDim objResponse.PackageList(i)._ratingDetails(objPostageList.Count - 1)
							End If
							For iPostageIndex As Integer = 0 To objPostageList.Count - 1
								nodPack = objPostageList(iPostageIndex)
								objResponse.PackageList(i)._ratingDetails(iPostageIndex) = New DomesticRatingDetail
								If nodPack.SelectNodes("./MailService").Count <> 0 Then
									objResponse.PackageList(i)._ratingDetails(iPostageIndex).MailService = nodPack.SelectSingleNode("./MailService").InnerText.Trim.ToUpper
								End If
								If nodPack.SelectNodes("./Rate").Count <> 0 Then
									' A non-numeric Rate makes Decimal.Parse throw, which fails the
									' whole transaction through the catch below.
									objResponse.PackageList(i)._ratingDetails(iPostageIndex).Rate = Decimal.Parse(nodPack.SelectSingleNode("./Rate").InnerText.Trim.ToUpper, Globalization.CultureInfo.InvariantCulture)
								End If
							Next
						End If
					End If
				Next
			Catch ex As Exception
				' Any parsing failure turns into a single transaction-level error, with the
				' same fixed message for every cause.
				objTransactionData.IsError = True
				objTransactionData.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM USPS"
			End Try
		End If
	End Sub

	''' ---------------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Determines if a service request errored out by testing for the existence of the Error tag
	''' </summary>
	''' <param name="objTransactionData">The completed transaction data object</param>
	''' ---------------------------------------------------------------------------------------------------------------
	Private Sub GetUSPSResponseFault(ByVal objTransactionData As TransactionStatus)

		' This may seem odd, if there are no package counts, why not check for a pre-XML error
		' This is because there are cases where some packages will error out but others may succeed
		' So even though an error count is greater than zero, the response is still valid for some
		' of the packages submitted
		If Not objTransactionData.IsError AndAlso objTransactionData.XMLResponse.SelectNodes("./Error").Count <> 0 Then
			objTransactionData.IsError = True
			If objTransactionData.XMLResponse.SelectNodes("./Error/Description").Count = 0 Then
				objTransactionData.TransactionErrorMessage = "THERE WAS AN ERROR, BUT NO DESCRIPTION CAN BE FOUND"
			Else
				' Unlike the per-package descriptions, this text is not passed through
				' UnescapeXml.
				objTransactionData.TransactionErrorMessage = objTransactionData.XMLResponse.SelectSingleNode("./Error/Description").InnerText
			End If
		End If

	End Sub
#End Region

End Class

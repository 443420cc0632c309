' Persists postal addresses to the Address table and deduplicates them by a content hash.
' SaveAddress and GetAddressID strip a trailing line break and hash the text fields with the state
' and country IDs. They then reuse the caller's ID, find a row with the same hash through
' DoesAddressExist, or (SaveAddress only) insert a new row and read back its identity. The GetSQL_
' functions only build statement text; reads go through GetSQL_Address and Populate_Address into a
' cls_Address, which is also the sync record type. Coordinates come from an HTTP geocoding request
' whose XML reply is scanned for the first nonzero latitude/longitude pair, and each method
' catches its own exceptions and reports them through typConnection.chlHandler.
Imports System.Security.Cryptography
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports icsSync

''' <summary>
''' Holds only shared methods and no instance state, so each call is given the connection object
''' that carries the database connector and the error handler.
''' </summary>
Public Class clsAddress

  ''' <summary>
  ''' Builds an UPDATE that rewrites all eight data columns of the row whose ID matches
  ''' typAddress.ID; text columns go through Str2SQL while the numeric IDs are concatenated
  ''' directly.
  ''' </summary>
  Private Shared Function GetSQL_Update_Address(ByVal typAddress As cls_Address, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL_Update_Statement As String = ""

    Try

      With typAddress

        sSQL_Update_Statement = " UPDATE [Address] "

        sSQL_Update_Statement += " SET "
        sSQL_Update_Statement += " [Address] = " & typConnection.dbcConnector.Str2SQL(.Address) & ", "
        sSQL_Update_Statement += " [Postcode] = " & typConnection.dbcConnector.Str2SQL(.Postcode) & ", "
        sSQL_Update_Statement += " [Suburb] = " & typConnection.dbcConnector.Str2SQL(.Suburb) & ", "
        sSQL_Update_Statement += " [StateID] = " & .StateID & ", "
        sSQL_Update_Statement += " [CountryID] = " & .CountryID & ", "
        sSQL_Update_Statement += " [AddressHash] = " & typConnection.dbcConnector.Str2SQL(.AddressHash) & ","
        ' Invariant culture keeps the decimal separator a point, so a latitude of -33.8 is written
        ' as -33.8 even where the machine's locale would print -33,8 and split the value into two
        ' list items.
        sSQL_Update_Statement += " [Latitude] = " & .Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
        sSQL_Update_Statement += " [Longitude] = " & .Longitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL_Update_Statement += " WHERE "
        sSQL_Update_Statement += " [ID] "
        sSQL_Update_Statement += " = "
        sSQL_Update_Statement &= .ID

      End With

    Catch Ex As Exception
      ' On failure the caller still gets runnable text: a call to the LogCriticalError procedure
      ' naming this method, in place of a half-built statement.
      sSQL_Update_Statement = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL_Update_Statement
  End Function

  ''' <summary>
  ''' Same columns as the update but without ID, which the database assigns; SaveAddress wraps this
  ''' in a batch that reads the new identity back.
  ''' </summary>
  Private Shared Function GetSQL_Insert_Address(ByVal typAddress As cls_Address, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL_Insert_Statement As String = ""

    Try

      With typAddress
        sSQL_Insert_Statement = " INSERT INTO [Address] "
        sSQL_Insert_Statement += " ( "
        sSQL_Insert_Statement += "  [Address] "
        sSQL_Insert_Statement += ", [Postcode] "
        sSQL_Insert_Statement += ", [Suburb] "
        sSQL_Insert_Statement += ", [StateID] "
        sSQL_Insert_Statement += ", [CountryID] "
        sSQL_Insert_Statement += ", [AddressHash] "
        sSQL_Insert_Statement += ", [Latitude] "
        sSQL_Insert_Statement += ", [Longitude] "
        sSQL_Insert_Statement += " ) "
        sSQL_Insert_Statement += " VALUES "
        sSQL_Insert_Statement += " ( "
        sSQL_Insert_Statement += typConnection.dbcConnector.Str2SQL(.Address)
        sSQL_Insert_Statement += ", " & typConnection.dbcConnector.Str2SQL(.Postcode)
        sSQL_Insert_Statement += ", " & typConnection.dbcConnector.Str2SQL(.Suburb)
        sSQL_Insert_Statement += ", " & .StateID
        sSQL_Insert_Statement += ", " & .CountryID
        sSQL_Insert_Statement += ", " & typConnection.dbcConnector.Str2SQL(.AddressHash)
        sSQL_Insert_Statement += ", " & .Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL_Insert_Statement += ", " & .Longitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL_Insert_Statement += " ) "

      End With

    Catch Ex As Exception
      sSQL_Insert_Statement = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL_Insert_Statement
  End Function

  ''' <summary>
  ''' Deletes by ID only, so an unsaved object (ID 0) produces a statement that targets ID 0.
  ''' </summary>
  Public Shared Function GetSQL_Delete_Address(ByVal typAddress As cls_Address, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL_Delete_Statement As String = ""

    Try

      sSQL_Delete_Statement = " DELETE [Address] "
      sSQL_Delete_Statement += " WHERE "
      sSQL_Delete_Statement += " [ID] = " & typAddress.ID

    Catch Ex As Exception
      sSQL_Delete_Statement = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL_Delete_Statement
  End Function

  ''' <summary>
  ''' The joined query sits inside a derived table aliased Address, so sCondition can filter on its
  ''' output columns such as AddressHash or StateCode, or on [Address].[ID]. sCondition is appended
  ''' verbatim and must start with WHERE or be empty.
  ''' </summary>
  Private Shared Function GetSQL_Address(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim sSQL_View_Statement As String = ""

    Try

      sSQL_View_Statement = "SELECT * FROM ("
      sSQL_View_Statement += " SELECT "

      sSQL_View_Statement += " [Address].[ID] "
      sSQL_View_Statement += ", [Address] "
      sSQL_View_Statement += ", [Postcode] "
      sSQL_View_Statement += ", [Suburb] "
      sSQL_View_Statement += ", [StateID], "
      ' The state and country code and description columns come from GenerateMLFieldStatement
      ' against the aliased Param and Param_ML joins below; no comma is written between these
      ' fragments here.
      sSQL_View_Statement += typConnection.chlHandler.GenerateMLFieldStatement("Code", "StateParam", "StateParam_ML", "StateCode")
      sSQL_View_Statement += typConnection.chlHandler.GenerateMLFieldStatement("Description", "StateParam", "StateParam_ML", "StateDescription")
      sSQL_View_Statement += " [CountryID], "
      sSQL_View_Statement += typConnection.chlHandler.GenerateMLFieldStatement("Code", "CountryParam", "CountryParam_ML", "CountryCode")
      sSQL_View_Statement += typConnection.chlHandler.GenerateMLFieldStatement("Description", "CountryParam", "CountryParam_ML", "CountryDescription")
      sSQL_View_Statement += " [AddressHash] "
      sSQL_View_Statement += " , [Latitude] "
      sSQL_View_Statement += " , [Longitude] "
      sSQL_View_Statement += " FROM [Address] "
      sSQL_View_Statement += " LEFT JOIN Param AS StateParam ON [Address].StateID = StateParam.ID "
      sSQL_View_Statement += " LEFT JOIN Param_ML AS StateParam_ML ON StateParam_ML.ParamID = StateParam.ID "
      ' The language filter is in the ON clause of a LEFT JOIN, so an address whose state has no
      ' text in the current language is still returned, with NULL state columns, instead of being
      ' dropped.
      sSQL_View_Statement += " AND StateParam_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID

      sSQL_View_Statement += " LEFT JOIN Param AS CountryParam ON [Address].CountryID = CountryParam.ID "
      sSQL_View_Statement += " LEFT JOIN Param_ML AS CountryParam_ML ON CountryParam_ML.ParamID = CountryParam.ID "
      sSQL_View_Statement += " AND CountryParam_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
      sSQL_View_Statement += " ) As Address "
      sSQL_View_Statement += sCondition

    Catch Ex As Exception
      sSQL_View_Statement = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL_View_Statement
  End Function

  ''' <summary>
  ''' Copies row lRow of the first table into typAddress. When the dataset is empty nothing is
  ''' assigned, so a fresh object keeps ID 0, which DoesAddressExist relies on to mean not found. A
  ''' NULL in StateID, CountryID, Latitude or Longitude makes the conversion throw; this is reported
  ''' and leaves the earlier fields already assigned.
  ''' </summary>
  Friend Shared Sub Populate_Address(ByVal dstDataset As DataSet, ByVal typAddress As cls_Address, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0)

    Try
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

        Case TrueFalseErrorType.False

          ' lRow defaults to 0; the hash backfill passes each row index in turn.
          With dstDataset.Tables(0).Rows(lRow)
            typAddress.ID = CLng(.Item("ID"))
            typAddress.Address = .Item("Address").ToString
            typAddress.Postcode = .Item("Postcode").ToString
            typAddress.Suburb = .Item("Suburb").ToString
            typAddress.StateID = CLng(.Item("StateID"))
            typAddress.CountryID = CLng(.Item("CountryID"))
            typAddress.AddressHash = .Item("AddressHash").ToString
            typAddress.Latitude = CDec(.Item("Latitude"))
            typAddress.Longitude = CDec(.Item("Longitude"))
          End With

        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End Select

    Catch Ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
    End Try

  End Sub

  ''' <summary>
  ''' Looks an address up without saving it. Returns the caller's own ID when its stored hash still
  ''' matches, the ID of a row with the same hash, or 0 when the address is blank or unknown.
  ''' </summary>
  Public Shared Function GetAddressID(ByVal typAddress As cls_Address, ByVal typConnection As clsConnectionVars) As Long
    Dim lAddressID As Long = 0
    Dim sHash As String = ""

    Try

      ' Done before hashing so "1 Main St" with and without a trailing line break gives the same
      ' hash; this also changes the caller's object.
      typAddress.Address = clsCommonFunctions.StripTrailingEnter(typAddress.Address, typConnection)

      sHash = GetAddressHash(typAddress, typConnection)

      If sHash = String.Empty Then
        Return 0
      End If

      ' A matching stored hash plus a positive ID means the fields are unchanged since the object
      ' was loaded or saved, so no query is needed.
      If (typAddress.AddressHash = sHash) And (typAddress.ID > 0) Then
        lAddressID = typAddress.ID
      Else
        ' lAddressID stays 0 when no row matches, since DoesAddressExist only assigns it on a hit.
        DoesAddressExist(sHash, lAddressID, typConnection)
      End If
    Catch Ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
    End Try

    Return lAddressID
  End Function

  ''' <summary>
  ''' Returns the ID to store for an address: 0 for a blank address, -1 on error, otherwise an
  ''' existing or newly inserted row's ID. Existing rows are only ever changed here by filling in
  ''' missing coordinates.
  ''' </summary>
  Public Shared Function SaveAddress(ByVal typAddress As cls_Address, ByVal typConnection As clsConnectionVars) As Long
    Dim lAddressID As Long
    Dim sHash As String = ""
    Dim sSQL As String = ""
    Dim dstDataSet As DataSet
    Dim bDisableGeocode As Boolean = False

    Try
      Dim typDefaultValueVar = New clsDefaultValueVar(typConnection, "ADDRESS")

      ' Geocoding is off when the ADDRESS default DO_NOT_AUTOMATICALLY_GEOCODE holds the same
      ' numeric value as the ID of the Yes entry.
      bDisableGeocode = Val(typDefaultValueVar.GetValue("DO_NOT_AUTOMATICALLY_GEOCODE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.Id)

      typAddress.Address = clsCommonFunctions.StripTrailingEnter(typAddress.Address, typConnection)

      sHash = GetAddressHash(typAddress, typConnection)

      If sHash = String.Empty Then
        Return 0
      End If

      'Make sure we don't exist
      If (typAddress.AddressHash = sHash) And (typAddress.ID > 0) Then

        ' A 0,0 pair is treated as never geocoded; the lookup then writes the coordinates straight
        ' to the existing row.
        If typAddress.Latitude = 0 And typAddress.Longitude = 0 AndAlso Not bDisableGeocode Then
          'just finding and saving the geocode
          GetAddressGeoCode(typAddress, typConnection, True)
        End If

        Return typAddress.ID
      End If

      ' The same content is already stored under some row, so that row's ID is returned and only
      ' that row is geocoded. The passed object keeps its own ID and hash.
      If DoesAddressExist(sHash, lAddressID, typConnection) Then
        Dim typExisting As New cls_Address
        GetAddress(typConnection, lAddressID, typExisting)

        If typExisting.Latitude = 0 And typExisting.Longitude = 0 AndAlso Not bDisableGeocode Then
          'just finding and saving the geocode
          GetAddressGeoCode(typExisting, typConnection, True)
        End If

        Return lAddressID
      End If

      ' Only a genuinely new address reaches this point, so the hash is stored on the object
      ' before it is inserted.
      typAddress.AddressHash = sHash

      ' Coordinates are fetched without an update because no row exists yet; they land on
      ' typAddress and go into the insert. A failed lookup leaves them at 0, so a later save of
      ' this object retries it.
      If Not bDisableGeocode Then
        'Now flip out to get the cordinates...
        GetAddressGeoCode(typAddress, typConnection, False)
      End If

      ' One batch inserts the row and selects the new identity, so the ID comes back as a
      ' single-row dataset read below.
      sSQL = "DECLARE @AddressID as Bigint " & vbCrLf
      sSQL += GetSQL_Insert_Address(typAddress, typConnection) & vbCrLf
      sSQL += " SET @AddressID = @@IDENTITY " & vbCrLf
      sSQL += " SELECT @AddressID as [ID]"

      dstDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          lAddressID = -1
        Case Else
          ' Copying the ID onto typAddress, next to the hash set earlier, lets a later save of the
          ' same object take the unchanged-hash shortcut.
          lAddressID = CLng(dstDataSet.Tables(0).Rows(0).Item("ID"))
          typAddress.ID = lAddressID
      End Select
      Return lAddressID
    Catch Ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Builds a one-line query from address, suburb and the state and country codes, sends it with a
  ''' one-second timeout, and takes the first latitude/longitude pair whose longitude is nonzero.
  ''' Returns False on a non-OK reply, no usable pair, a failed update or any exception, and True
  ''' otherwise, including when the coordinates were already current. With bAndUpdate the row with
  ''' typAddress.ID is updated too.
  ''' </summary>
  Public Shared Function GetAddressGeoCode(ByVal typAddress As cls_Address, ByVal typConnection As clsConnectionVars, ByVal bAndUpdate As Boolean) As Boolean
    Dim decLatitude As Decimal = 0
    Dim decLongitude As Decimal = 0
    Dim sAddress As String = ""
    Dim sURLAddress As String = ""
    Dim sURL As String = "http://maps.googleapis.com/maps/api/geocode/xml?"
    Dim sSQL As String = ""

    Try
      ' Example: "1 Main St" & vbCrLf & "Level 2", Suburb "Town", StateCode "NSW" becomes
      ' "1%20Main%20St%20Level%202%2CTown%2CNSW".
      sAddress = typAddress.Address & "," & typAddress.Suburb
      ' The codes are only filled by GetAddress, so an object built elsewhere sends just its
      ' address and suburb.
      If typAddress._StateCode <> "" Then
        sAddress = sAddress & "," & typAddress._StateCode
      End If
      If typAddress._CountryCode <> "" Then
        sAddress = sAddress & "," & typAddress._CountryCode
      End If

      sAddress = sAddress.Replace(vbCr, " ")
      sAddress = sAddress.Replace(vbLf, " ")
      ' This is a single pass, so three spaces in a row become two, not one. The next line turns
      ' an empty suburb's "1 Main St,,NSW" into "1 Main St,NSW".
      sAddress = sAddress.Replace("  ", " ")
      sAddress = sAddress.Replace(",,", ",")

      ' Spaces become plus signs, which EscapeDataString encodes as %2B and the next line turns
      ' into %20; a literal plus in the address is therefore also sent as a space.
      sAddress = sAddress.Replace(" ", "+")

      sURLAddress = Uri.EscapeDataString(sAddress).Replace("%2B", "%20")

      sURL = sURL & "address=" & sURLAddress
      sURL = sURL & "&sensor=false"

      Dim oWebReq As System.Net.WebRequest = System.Net.WebRequest.Create(sURL)
      ' WebRequest defaults to a 100-second timeout; this caps the wait at one second, and a
      ' timeout lands in the catch and returns False.
      If oWebReq.Timeout > 1000 Then
        oWebReq.Timeout = 1000
      End If

      Using oResp As System.Net.HttpWebResponse = CType(oWebReq.GetResponse(), System.Net.HttpWebResponse)
      If oResp.StatusCode = System.Net.HttpStatusCode.OK Then
        ' The whole reply is copied into memory in reads of up to 2049 bytes (an array bound of
        ' 2048 gives 2049 elements), then decoded as ASCII.
        Dim oMS As New System.IO.MemoryStream()
        Using oSR As System.IO.Stream = oResp.GetResponseStream()
        Dim buf(2048) As Byte
        Dim nRead As Integer = oSR.Read(buf, 0, buf.Length)

        While nRead > 0
          oMS.Write(buf, 0, nRead)
          nRead = oSR.Read(buf, 0, buf.Length)
        End While

        oSR.Close()
        End Using
        oMS.Close()

        Dim barrData As Byte() = oMS.ToArray
        Dim xml As String = (New System.Text.ASCIIEncoding).GetString(barrData)

        ' InStr is 1-based and returns 0 when the text is absent, so iPos is -1 when the reply has
        ' no <lat> tag and otherwise the position just before the first one.
        Dim iPos As Integer = InStr(xml, "<lat>") - 1
        Dim ilenXML As Integer = xml.Length
        Dim sTemp(ilenXML, 2) As String
        Dim i As Integer = 1

        If iPos > -1 Then
          Do
            If InStr(iPos, xml, "<lat>", CompareMethod.Text) Then
              ' Each Mid takes the text between a tag and its closing tag: with <lat> found at 10,
              ' the value starts at 15 and its length is the </lat> position minus 15. Longitude
              ' is read the same way from the next <lng> after iPos.
              sTemp(i, 1) = Mid(xml, InStr(iPos, xml, "<lat>", CompareMethod.Text) + 5, InStr(iPos, xml, "</lat>", CompareMethod.Text) - (InStr(iPos, xml, "<lat>", CompareMethod.Text) + 5))
              sTemp(i, 2) = Mid(xml, InStr(iPos, xml, "<lng>", CompareMethod.Text) + 5, InStr(iPos, xml, "</lng>", CompareMethod.Text) - (InStr(iPos, xml, "<lng>", CompareMethod.Text) + 5))
              ' Moves the search to the > of the </lng> just read (six characters long, hence +
              ' 5), so the next pass finds the following pair; pairs are stored from row 1.
              iPos = InStr(iPos, xml, "</lng>", CompareMethod.Text) + 5
              i = i + 1
            Else
              Exit Do
            End If
          Loop
          xml = ""
          ' Unfilled rows hold Nothing, which Convert.ToDecimal turns into 0, so the loop runs on
          ' to the first pair with a nonzero longitude. If there is none, both values end at 0.
          For i = 1 To ilenXML
            xml = xml & sTemp(i, 1) & "," & sTemp(i, 2)
            decLatitude = Convert.ToDecimal(sTemp(i, 1), System.Globalization.CultureInfo.InvariantCulture)
            decLongitude = Convert.ToDecimal(sTemp(i, 2), System.Globalization.CultureInfo.InvariantCulture)
            If decLongitude <> 0 Then
              Exit For
            End If
          Next
        End If
      Else
        Return False
      End If
      End Using
      ' A zero longitude serves as the no-result marker here, as in SaveAddress.
      If decLongitude = 0 Then
        Return False
      End If

      ' The object and the row are only touched when a coordinate differs from what typAddress
      ' already holds.
      If decLatitude <> typAddress.Latitude Or decLongitude <> typAddress.Longitude Then
        typAddress.Latitude = decLatitude
        typAddress.Longitude = decLongitude

        If bAndUpdate Then
          sSQL = "UPDATE Address SET Latitude = " & decLatitude.ToString(System.Globalization.CultureInfo.InvariantCulture) & " , Longitude = " & decLongitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
          sSQL = sSQL & " WHERE ID = " & typAddress.ID

          If Not typConnection.dbcConnector.ExecSQL(sSQL) Then
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return False
          End If
        End If

      End If

    Catch ex As Exception
      ' Failures in this method go to LogError rather than Err_Handler, unlike the rest of the
      ' class.
      typConnection.chlHandler.LogError(Reflection.MethodBase.GetCurrentMethod.Name, ex.ToString)
      Return False
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Hashes the address, postcode, suburb, state ID and country ID, joined without separators, with
  ''' MD5 and Base64-encodes the 16-byte digest into a 24-character string. Coordinates are left
  ''' out, so geocoding never changes the hash. Returns "" on error, which callers treat as a blank
  ''' address.
  ''' </summary>
  Public Shared Function GetAddressHash(ByVal typAddress As cls_Address, ByVal typConnection As clsConnectionVars) As String
    Dim sHash As String = ""
    Dim sAddress As String = ""

    Try
      sAddress = typAddress.Address & typAddress.Postcode
      sAddress = sAddress & typAddress.Suburb & typAddress.StateID & typAddress.CountryID

      ' With every text field empty and both IDs 0 the concatenation is exactly "00", so a blank
      ' address gets no hash and is never saved.
      If sAddress = "00" Then
        Return ""
      End If

      Dim typAlgorithm As New MD5CryptoServiceProvider

      sHash = Convert.ToBase64String(typAlgorithm.ComputeHash(System.Text.Encoding.ASCII.GetBytes(sAddress)))
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sHash
  End Function

  ''' <summary>
  ''' Reads every row with an empty or NULL AddressHash and returns one UPDATE per row, separated by
  ''' line breaks, for the caller to execute as a batch; nothing is run here. No matching rows gives
  ''' an empty builder.
  ''' </summary>
  Private Shared Function GetSQL_AddressHashForNonHashedAddresses(ByVal typConnection As clsConnectionVars) As System.Text.StringBuilder
    Dim sSQL As New System.Text.StringBuilder

    Try

      Dim sSQL_Select As String = ""
      Dim dstAddressList As DataSet
      Dim typAddress As New cls_Address
      Dim sHash As String = ""

      sSQL_Select = "SELECT * FROM Address WHERE AddressHash = '' OR AddressHash IS NULL ORDER BY [ID] "

      dstAddressList = typConnection.dbcConnector.GetDataSet(sSQL_Select)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dstAddressList)

        Case TrueFalseErrorType.False

          For i As Integer = 0 To dstAddressList.Tables(0).Rows.Count - 1
            ' One cls_Address is reused across rows; Populate_Address overwrites all nine fields
            ' for each row before it is hashed.
            Populate_Address(dstAddressList, typAddress, typConnection, i)

            sHash = GetAddressHash(typAddress, typConnection)

            sSQL.Append("UPDATE [Address] SET [AddressHash] = " & typConnection.dbcConnector.Str2SQL(sHash) & " WHERE [ID] = " & typAddress.ID & vbCrLf)

          Next

        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End Select

    Catch Ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function

  ''' <summary>
  ''' Returns True and sets lAddressID when a row with this hash exists; if several share it, the
  ''' first returned row wins. lAddressID is left untouched otherwise.
  ''' </summary>
  Private Shared Function DoesAddressExist(ByVal sHash As String, ByRef lAddressID As Long, ByVal typConnection As clsConnectionVars) As Boolean
    Dim sSQL_Address As String
    Dim dstAddressData As DataSet
    Dim typAddress As New cls_Address

    Try
      sSQL_Address = GetSQL_Address(typConnection, "WHERE AddressHash = " & typConnection.dbcConnector.Str2SQL(sHash))

      dstAddressData = typConnection.dbcConnector.GetDataSet(sSQL_Address)
      Populate_Address(dstAddressData, typAddress, typConnection)

      ' ID > 0 is the found signal because Populate_Address leaves the new object's ID at 0 when
      ' the query returns no rows.
      If typAddress.ID > 0 Then
        lAddressID = typAddress.ID
        Return True
      Else
        Return False
      End If
    Catch Ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Fills typAddress from the row with lAddressID, including the state and country codes and
  ''' descriptions in the current language; if no row matches, the object is left as it was.
  ''' </summary>
  Public Shared Sub GetAddress(ByVal typConnection As clsConnectionVars, ByVal lAddressID As Long, ByVal typAddress As cls_Address)
    Try
      Dim sSQL As String
      Dim dstAddress As DataSet

      With typConnection
        sSQL = GetSQL_Address(typConnection, " WHERE [Address].[ID] = " & lAddressID)
        dstAddress = .dbcConnector.GetDataSet(sSQL)

        Select Case .dbcConnector.DatasetIsEmpty(dstAddress)

          Case TrueFalseErrorType.False
            With dstAddress.Tables(0).Rows(0)
              Populate_Address(dstAddress, typAddress, typConnection)
              typAddress._StateCode = .Item("StateCode").ToString
              typAddress._StateDescription = .Item("StateDescription").ToString
              typAddress._CountryCode = .Item("CountryCode").ToString
              typAddress._CountryDescription = .Item("CountryDescription").ToString
            End With

          Case TrueFalseErrorType.Error
            .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        End Select
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

  ''' <summary>
  ''' Two-line print layout, for example "1 Main St" then "Town NSW 2000". When the Global Directory
  ''' module is installed, the state description replaces the code. The state fields are only set by
  ''' GetAddress, so on other objects that slot is blank.
  ''' </summary>
  Public Shared Function GetAddressPrintFormat(ByVal typAddress As cls_Address, ByVal typConnection As clsConnectionVars) As String
    Dim sAddress As String = ""

    Try
      If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.GlobalDirectory, typConnection, False) Then
        With typAddress
          sAddress = .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
        End With
      Else
        With typAddress
          sAddress = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
        End With
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sAddress
  End Function
End Class
''' <summary>
''' Pairs a table name with the text of an SQL statement.
''' </summary>
Public Class cls_Printing_SQL_Statement
  Public TableName As String = ""
  Public SQL_Statement As String = ""
End Class

''' <summary>
''' Sync record for one Address row, where the attributes mark which fields cls_Sync transfers. ID
''' and the four underscore lookup fields stay local, while StateID and CountryID are flagged for
''' GUID lookup in PARAM.
''' </summary>
<Serializable()> _
<cls_Sync.Table("Address", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_Address
  Inherits cls_Sync

  ''' <summary>
  ''' Local identity, where 0 means not saved; the save and lookup code treats any positive value as
  ''' an existing row.
  ''' </summary>
  <cls_Sync.Field(Sync:=False)> Public ID As Long

  <cls_Sync.Field(Sync:=True)> Public Address As String = ""
  <cls_Sync.Field(Sync:=True)> Public Postcode As String = ""
  <cls_Sync.Field(Sync:=True)> Public Suburb As String = ""
  <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.State")> Public StateID As Long
  <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.Country")> Public CountryID As Long
  ''' <summary>
  ''' Base64 MD5 value set by GetAddressHash; an equal hash marks two addresses as the same row.
  ''' </summary>
  <cls_Sync.Field(Sync:=True)> Public AddressHash As String = ""
  ''' <summary>
  ''' Latitude and Longitude both 0 means not yet geocoded, which SaveAddress uses to decide whether
  ''' to look them up.
  ''' </summary>
  <cls_Sync.Field(Sync:=True)> Public Latitude As Decimal = 0
  <cls_Sync.Field(Sync:=True)> Public Longitude As Decimal = 0
  <cls_Sync.Field(Sync:=False)> Public _StateCode As String = "" 'When Global Directory Modules installed lookup details for address fields
  <cls_Sync.Field(Sync:=False)> Public _StateDescription As String = "" 'When Global Directory Modules installed lookup details for address fields
  <cls_Sync.Field(Sync:=False)> Public _CountryCode As String = "" 'When Global Directory Modules installed lookup details for address fields
  <cls_Sync.Field(Sync:=False)> Public _CountryDescription As String = "" 'When Global Directory Modules installed lookup details for address fields

  ''' <summary>
  ''' MemberwiseClone gives a shallow copy; the fields declared here are numbers and immutable
  ''' strings, so the copy can be edited without affecting the original. On failure a new empty
  ''' address is returned.
  ''' </summary>
  Public Function Clone(typConnection As clsConnectionVars) As cls_Address
    Dim typNew As New cls_Address

    Try
      typNew = DirectCast(MemberwiseClone(), cls_Address)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typNew
  End Function
End Class

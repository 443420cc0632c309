' Reads, writes and rebuilds the distribution lines of a creditor invoice in the
' FMS_CreditorInvoiceDist table. The GetSQL_ functions build SQL text, and
' typConnection.dbcConnector runs it. On the write side, the single-row Insert and Update wrappers
' run one statement each, while SaveInvoiceDistributions deletes every line of an invoice and then
' inserts its whole array. On the read side, GetSQL_FMS_CreditorInvoiceDist builds a joined select
' that can leave out trade-creditor lines; GetGLDistributions returns it as a DataView, and
' GetCreditorInvoiceDistributions and PopulateDistributions turn the rows into
' cls_FMS_CreditorInvoiceDist objects through Populate_FMS_CreditorInvoiceDist. Failures go to
' chlHandler.Err_Handler instead of being thrown, so callers see False, empty SQL, empty arrays or
' default objects.
Option Strict On
Option Explicit On

Imports CommonLibrary

Public Class clsCreditorInvoiceDistribution

  ''' <summary>
  ''' Shared cache of the "CREDITOR" default values. Only GetSQL_FMS_CreditorInvoiceDist creates it,
  ''' the first time it is asked to exclude trade-creditor lines, and every later call reuses the
  ''' same object.
  ''' </summary>
  Private Shared _typCreditorDefaults As clsDefaultValueVar

  ''' <summary>
  ''' Returns an empty view with the same columns the select in GetSQL_FMS_CreditorInvoiceDist
  ''' produces, except ID and CreditorInvoiceID. A grid can therefore be bound before any rows
  ''' exist, and GetGLDistributions falls back to it when its query throws.
  ''' </summary>
  Public Shared Function GetDefaultGLDistribution(ByVal typConnection As clsConnectionVars) As DataView

    Dim dtvDataview As New DataView(New DataTable("Table"))

    Try

      With dtvDataview.Table.Columns

        .Add("GL_Location", GetType(String))
        .Add("GL_AcctNo", GetType(String))
        .Add("GL_AcctName", GetType(String))
        .Add("Description", GetType(String))
        .Add("TaxInclAmount", GetType(Decimal))
        .Add("TaxCode", GetType(String))
        .Add("TaxID", GetType(Int64))
        .Add("Amount", GetType(Decimal))
        .Add("ForeignAmount", GetType(Decimal))
        .Add("GL_LocationID", GetType(Int64))
        .Add("GL_AccountID", GetType(Int64))
        .Add("CurrencyID", GetType(Int64))

      End With

      ' The table is wrapped in a DataSet because SetDefault takes one, and because
      ' PopulateDistributions reaches the rows through DataView.Table.DataSet, which is Nothing
      ' for a table that belongs to no DataSet.
      Dim dtsDataset As New DataSet
      dtsDataset.Tables.Add(dtvDataview.Table)

      gcmlFunction.SetDefault(dtsDataset, "")

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try

    Return dtvDataview

  End Function


  ''' <summary>
  ''' Copies row lRow (the first row by default) of the first table into a new object. Every numeric
  ''' column goes through CLng or CDbl, so a DBNull value throws; the catch reports it and returns
  ''' the object filled only up to that column. Joined display columns such as TaxCode are not read.
  ''' </summary>
  Public Shared Function Populate_FMS_CreditorInvoiceDist(ByVal dtsDataset As DataSet, _
                                                    ByVal typConnection As clsConnectionVars, _
                                                    Optional ByVal lRow As Long = 0) As cls_FMS_CreditorInvoiceDist

    Dim typFMS_CreditorInvoiceDist As New cls_FMS_CreditorInvoiceDist

    Try

      ' Only a result of 0 reads the row. The Error result is reported, and any other result
      ' returns the object with its initial values.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case 0

          With dtsDataset.Tables(0).Rows(CInt(lRow))

            typFMS_CreditorInvoiceDist.ID = CLng(.Item("ID"))
            typFMS_CreditorInvoiceDist.CreditorInvoiceID = CLng(.Item("CreditorInvoiceID"))
            typFMS_CreditorInvoiceDist.GL_AccountID = CLng(.Item("GL_AccountID"))
            typFMS_CreditorInvoiceDist.GL_LocationID = CLng(.Item("GL_LocationID"))
            typFMS_CreditorInvoiceDist.Description = .Item("Description").ToString
            typFMS_CreditorInvoiceDist.Amount = CDbl(.Item("Amount"))
            typFMS_CreditorInvoiceDist.ForeignAmount = CDbl(.Item("ForeignAmount"))
            typFMS_CreditorInvoiceDist.TaxID = CLng(.Item("TaxID"))
            typFMS_CreditorInvoiceDist.TaxInclAmount = CDbl(.Item("TaxInclAmount"))
            typFMS_CreditorInvoiceDist.CurrencyID = CLng(.Item("CurrencyID"))

          End With
        Case DBConnector.TrueFalseErrorType.Error
          ' ERROR
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try

    Return typFMS_CreditorInvoiceDist

  End Function


  ''' <summary>
  ''' Runs the UPDATE for one line, matched by its ID. It returns True only when ExecSQL succeeds;
  ''' otherwise it reports the connector's last error and leaves the False set below.
  ''' </summary>
  Public Shared Function UpdateFMS_CreditorInvoiceDist(ByVal typFMS_CreditorInvoiceDist As cls_FMS_CreditorInvoiceDist, _
                                                ByVal typConnection As clsConnectionVars) As Boolean

    ' Set first so that both the failed-ExecSQL path and the catch path return False.
    UpdateFMS_CreditorInvoiceDist = False

    Try

      Dim strSQL As String = ""
      strSQL = GetSQL_Update_FMS_CreditorInvoiceDist(typFMS_CreditorInvoiceDist, typConnection)

      If typConnection.dbcConnector.ExecSQL(strSQL) Then
        UpdateFMS_CreditorInvoiceDist = True
      Else
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try

  End Function

  ''' <summary>
  ''' Replaces all lines of the invoice with its InvoiceDistributions array. The delete and the
  ''' inserts go through two separate ExecTransaction calls, and no insert is attempted when the
  ''' delete call returns False.
  ''' </summary>
  Public Shared Function SaveInvoiceDistributions(ByVal typCreditorInvoice As cls_FMS_CreditorInvoice, _
                                          ByVal typConnection As clsConnectionVars) As Boolean

    Try

      Dim strSQL As String = ""
      strSQL = GetSQL_Delete_FMS_CreditorInvoiceDist(typCreditorInvoice.ID, typConnection)

      Dim blnReturn As Boolean = typConnection.dbcConnector.ExecTransaction(strSQL)
      ' This early return does not call Err_Handler, so the caller only sees False.
      If blnReturn = False Then
        Return False
      End If

      Dim lCount As Integer
      strSQL = ""
      ' An empty array skips the loop, and ExecTransaction is then called with an empty string. An
      ' array that is Nothing throws on .Length, which the catch turns into False after the delete
      ' has already run.
      For lCount = 0 To typCreditorInvoice.InvoiceDistributions.Length - 1

        With typCreditorInvoice
          ' Each line is stamped with this invoice's ID before its SQL is built. This changes the
          ' caller's objects, so lines taken from elsewhere or newly created all attach to this
          ' invoice.
          .InvoiceDistributions(lCount).CreditorInvoiceID = .ID
          ' The statements are joined with CRLF into one batch. A line whose SQL build failed
          ' contributes its EXEC LogCriticalError statement to the batch in place of an insert.
          strSQL = strSQL & GetSQL_Insert_FMS_CreditorInvoiceDist(.InvoiceDistributions(lCount), typConnection) & vbCrLf
        End With
      Next

      Return typConnection.dbcConnector.ExecTransaction(strSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
      Return False
    End Try

  End Function


  ''' <summary>
  ''' Inserts one line with a single ExecSQL call. It returns True on success; otherwise it reports
  ''' the connector's error and returns False, as the Update wrapper does.
  ''' </summary>
  Public Shared Function InsertFMS_CreditorInvoiceDist(ByVal typFMS_CreditorInvoiceDist As cls_FMS_CreditorInvoiceDist, _
                                                ByVal typConnection As clsConnectionVars) As Boolean

    InsertFMS_CreditorInvoiceDist = False

    Try

      Dim strSQL As String = ""
      strSQL = GetSQL_Insert_FMS_CreditorInvoiceDist(typFMS_CreditorInvoiceDist, typConnection)

      If typConnection.dbcConnector.ExecSQL(strSQL) Then
        InsertFMS_CreditorInvoiceDist = True
      Else
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try

  End Function


  ''' <summary>
  ''' Builds an INSERT of every column except ID. Long values are concatenated as they are, and
  ''' Description is the only value passed through Str2SQL. The three amounts are formatted with the
  ''' invariant culture, so the decimal separator is always a point: an Amount of 1234.5 is written
  ''' as 1234.5, never 1234,5, whatever the user's regional settings.
  ''' </summary>
  Public Shared Function GetSQL_Insert_FMS_CreditorInvoiceDist(ByVal typFMS_CreditorInvoiceDist As cls_FMS_CreditorInvoiceDist, _
                                                        ByVal typConnection As clsConnectionVars) As String

    GetSQL_Insert_FMS_CreditorInvoiceDist = ""

    Try

      With typFMS_CreditorInvoiceDist

        GetSQL_Insert_FMS_CreditorInvoiceDist = " INSERT INTO [FMS_CreditorInvoiceDist] "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= " ( "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= "  [CreditorInvoiceID] "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", [GL_AccountID] "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", [GL_LocationID] "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", [Description] "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", [Amount] "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", [ForeignAmount] "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", [TaxID] "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", [TaxInclAmount] "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", [CurrencyID] "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= " ) "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= " VALUES "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= " ( "
        GetSQL_Insert_FMS_CreditorInvoiceDist &= "  " & .CreditorInvoiceID
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", " & .GL_AccountID
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", " & .GL_LocationID
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", " & .ForeignAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", " & .TaxID
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", " & .TaxInclAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
        GetSQL_Insert_FMS_CreditorInvoiceDist &= ", " & .CurrencyID
        GetSQL_Insert_FMS_CreditorInvoiceDist &= " ) "

      End With
    Catch ex As Exception
      ' On failure it returns a statement that calls LogCriticalError with this method's name. A
      ' batch or ExecSQL call built from the result then runs that logging call instead of a
      ' broken insert.
      GetSQL_Insert_FMS_CreditorInvoiceDist = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try

  End Function


  ''' <summary>
  ''' Builds an UPDATE that overwrites every column of the row whose ID equals .ID. The values are
  ''' formatted the same way as in the INSERT builder, so both statements store identical values for
  ''' the same object.
  ''' </summary>
  Public Shared Function GetSQL_Update_FMS_CreditorInvoiceDist(ByVal typFMS_CreditorInvoiceDist As cls_FMS_CreditorInvoiceDist, _
                                                        ByVal typConnection As clsConnectionVars) As String

    GetSQL_Update_FMS_CreditorInvoiceDist = ""

    Try

      With typFMS_CreditorInvoiceDist

        GetSQL_Update_FMS_CreditorInvoiceDist = " UPDATE [FMS_CreditorInvoiceDist] "
        GetSQL_Update_FMS_CreditorInvoiceDist &= " SET "
        GetSQL_Update_FMS_CreditorInvoiceDist &= " [CreditorInvoiceID] = " & .CreditorInvoiceID
        GetSQL_Update_FMS_CreditorInvoiceDist &= ", [GL_AccountID] = " & .GL_AccountID
        GetSQL_Update_FMS_CreditorInvoiceDist &= ", [GL_LocationID] = " & .GL_LocationID
        GetSQL_Update_FMS_CreditorInvoiceDist &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
        GetSQL_Update_FMS_CreditorInvoiceDist &= ", [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
        GetSQL_Update_FMS_CreditorInvoiceDist &= ", [TaxID] = " & .TaxID
        GetSQL_Update_FMS_CreditorInvoiceDist &= ", [TaxInclAmount] = " & .TaxInclAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
        GetSQL_Update_FMS_CreditorInvoiceDist &= ", [ForeignAmount] = " & .ForeignAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
        GetSQL_Update_FMS_CreditorInvoiceDist &= ", [CurrencyID] = " & .CurrencyID
        GetSQL_Update_FMS_CreditorInvoiceDist &= " WHERE "
        GetSQL_Update_FMS_CreditorInvoiceDist &= " [ID] "
        GetSQL_Update_FMS_CreditorInvoiceDist &= " = "
        GetSQL_Update_FMS_CreditorInvoiceDist &= .ID

      End With

    Catch ex As Exception
      ' Returns the same LogCriticalError fallback as the INSERT builder, so the caller's ExecSQL
      ' runs the logging statement.
      GetSQL_Update_FMS_CreditorInvoiceDist = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try

  End Function

  ''' <summary>
  ''' Builds a DELETE of every line that belongs to the given invoice ID; SaveInvoiceDistributions
  ''' runs it before re-inserting the invoice's lines.
  ''' </summary>
  Public Shared Function GetSQL_Delete_FMS_CreditorInvoiceDist(ByVal lCreditorInvoiceID As Long, _
                                                     ByVal typConnection As clsConnectionVars) As String

    GetSQL_Delete_FMS_CreditorInvoiceDist = ""

    Try

      GetSQL_Delete_FMS_CreditorInvoiceDist = " DELETE [FMS_CreditorInvoiceDist] "
      GetSQL_Delete_FMS_CreditorInvoiceDist &= " WHERE "
      GetSQL_Delete_FMS_CreditorInvoiceDist &= " [CreditorInvoiceID] = " & lCreditorInvoiceID

    Catch ex As Exception
      GetSQL_Delete_FMS_CreditorInvoiceDist = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try

  End Function

  ''' <summary>
  ''' Builds the select of an invoice's lines, with account, location and tax display columns joined
  ''' in. With bExcludeTradeCreditor it first resolves the trade-creditor location and account pair,
  ''' plus an alternative pair when the creditor group supplies one, and filters out lines that
  ''' match either pair. Any early exit returns the empty string set below.
  ''' </summary>
  Public Shared Function GetSQL_FMS_CreditorInvoiceDist(ByVal lCreditorInvoiceID As Long, _
                                               ByVal typConnection As clsConnectionVars, _
                                               Optional ByVal bExcludeTradeCreditor As Boolean = False, _
                                               Optional ByVal lCurrencyID As Long = -1) As String

    GetSQL_FMS_CreditorInvoiceDist = ""

    Try

      Dim lTradeCreditor_GLLocationID As Long
      Dim lTradeCreditor_GLAccountID As Long
      Dim lAlternativeTradeCreditor_GLLocationID As Long
      Dim lAlternativeTradeCreditor_GLAccountID As Long

      ' A currency other than the operating one uses the foreign trade-creditor pair. Otherwise
      ' the pair comes from the single default, and the creditor group adds an alternative pair
      ' when TRADECREDITOR_BY_CREDGROUP is yes.
      If bExcludeTradeCreditor Then
        ' Loaded on first use and then kept for all later calls. It is created even when the
        ' foreign-currency branch below does not read it.
        If _typCreditorDefaults Is Nothing Then
          _typCreditorDefaults = New clsDefaultValueVar(typConnection, _
                                                  "CREDITOR")

        End If

        ' Both the default of -1 and the 0 that GetGLDistributions passes fail the > 0 test, so
        ' they take the operating-currency path. For example, lCurrencyID 5 with an operating
        ' currency of 1 takes the foreign pair, while 1 itself takes the default pair.
        If lCurrencyID > 0 AndAlso lCurrencyID <> clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then
          If gcsiClient.GeneralLedger.SetForeignTradeCreditor_GLAccountID_GLLocationID(lCurrencyID, _
                                                                                    lTradeCreditor_GLAccountID, _
                                                                                    lTradeCreditor_GLLocationID) = False Then
            Exit Function
          End If
        Else

          ' The default is compared as a string with the Yes value; any other value, including an
          ' empty one, takes the single-default branch.
          If _typCreditorDefaults.GetValue_DefaultValue("TRADECREDITOR_BY_CREDGROUP") = clsYesNoVar.Yes(typConnection) Then

            If gcsiClient.GeneralLedger.SetTradeCreditor_GLDetails(lTradeCreditor_GLAccountID, _
                                                                lTradeCreditor_GLLocationID) = False Then
              Exit Function
            End If

            ' GetCreditorGroup returns 0 when the invoice or its creditor is not found, or when
            ' the lookup fails.
            Dim lCreditorGroupID As Long = GetCreditorGroup(lCreditorInvoiceID, typConnection)

            ' The result of this call is not checked. The alternative pair is used only if both of
            ' its values come back above 0, as tested when the filter is appended.
            gcsiClient.GeneralLedger.SetTradeCreditors_ByCreditorGroup(lCreditorGroupID, _
                                                                       lAlternativeTradeCreditor_GLAccountID, _
                                                                       lAlternativeTradeCreditor_GLLocationID)

          Else
            If gcsiClient.GeneralLedger.SetTradeCreditor_GLDetails(lTradeCreditor_GLAccountID, _
                                                                lTradeCreditor_GLLocationID) = False Then
              Exit Function
            End If
          End If
        End If

        ' Both values of the main pair must be at least 1 before they are used in the filter.
        ' Otherwise a multi-language warning is shown, and the empty SQL string is returned.
        If lTradeCreditor_GLLocationID < 1 Then
          typConnection.chlHandler.MLMsg_Handler("TradeCreditorAccount_1", vbExclamation)
          Exit Function
        End If

        If lTradeCreditor_GLAccountID < 1 Then
          typConnection.chlHandler.MLMsg_Handler("TradeCreditorAccount_2", vbExclamation)
          Exit Function
        End If
      End If

      ' The joins sit inside a derived table that is aliased back to FMS_CreditorInvoiceDist. The
      ' outer WHERE and the ORDER BY ID therefore refer to the distribution's own columns, not to
      ' the joined tables' ID columns. LEFT JOINs keep lines whose account, location or tax row is
      ' missing, with null names. The ML joins take only the current language's row.
      GetSQL_FMS_CreditorInvoiceDist = " SELECT * FROM " & vbCrLf _
                                     & "( SELECT " & vbCrLf _
                                     & "  [FMS_CreditorInvoiceDist].[ID] " & vbCrLf _
                                     & ", [CreditorInvoiceID] " & vbCrLf _
                                     & ", [FMS_CreditorInvoiceDist].[GL_AccountID] " & vbCrLf _
                                     & ", [FMS_CreditorInvoiceDist].[GL_LocationID] " & vbCrLf _
                                     & ", [FMS_CreditorInvoiceDist].[Description] " & vbCrLf _
                                     & ", [FMS_CreditorInvoiceDist].[Amount] " & vbCrLf _
                                     & ", [FMS_CreditorInvoiceDist].[ForeignAmount] " & vbCrLf _
                                     & ", [FMS_CreditorInvoiceDist].[TaxInclAmount] " & vbCrLf _
                                     & ", [FMS_CreditorInvoiceDist].[TaxID] " & vbCrLf _
                                     & ", [FMS_CreditorInvoiceDist].[CurrencyID] " & vbCrLf _
                                     & ", Tax.Code AS [TaxCode] " & vbCrLf _
                                     & ", [FMS_GL_Account].[GL_AccountNo] AS [GL_AcctNo] " & vbCrLf _
                                     & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_Location") & vbCrLf _
                                     & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", "FMS_Account_ML", "GL_AcctName") & vbCrLf _
                                     & " FROM [FMS_CreditorInvoiceDist] " & vbCrLf _
                                     & " LEFT JOIN [FMS_GL_Location] ON [FMS_GL_Location].[ID] = [FMS_CreditorInvoiceDist].[GL_LocationID] " & vbCrLf _
                                     & " LEFT JOIN [FMS_GL_Location_ML] ON [FMS_GL_Location_ML].[GL_LocationID] = [FMS_GL_Location].[ID] AND [FMS_GL_Location_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & "" & vbCrLf _
                                     & " LEFT JOIN [FMS_GL_Account] ON [FMS_GL_Account].[ID] = [FMS_CreditorInvoiceDist].[GL_AccountID] " & vbCrLf _
                                     & " LEFT JOIN [FMS_Account] ON [FMS_Account].[ID] = [FMS_GL_Account].[AccountID] " & vbCrLf _
                                     & " LEFT JOIN [FMS_Account_ML] ON [FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] AND [FMS_Account_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & "" & vbCrLf _
                                     & " LEFT JOIN [Param] AS Tax ON [Tax].[ID] = [FMS_CreditorInvoiceDist].[TaxID] " & vbCrLf _
                                     & " ) AS [FMS_CreditorInvoiceDist] " & vbCrLf _
                                     & " WHERE [FMS_CreditorInvoiceDist].[CreditorInvoiceID] = " & lCreditorInvoiceID & "" & vbCrLf

      If bExcludeTradeCreditor Then
        ' Only lines that match both values of the pair are dropped. For example, with location 3
        ' and account 40, a line with location 3 and account 40 is removed, but location 3 with
        ' account 41 stays.
        GetSQL_FMS_CreditorInvoiceDist = GetSQL_FMS_CreditorInvoiceDist _
                                     & "   AND NOT ( " & vbCrLf _
                                     & "       [FMS_CreditorInvoiceDist].[GL_LocationID] = " & lTradeCreditor_GLLocationID & "" & vbCrLf _
                                     & "   AND [FMS_CreditorInvoiceDist].[GL_AccountID] = " & lTradeCreditor_GLAccountID & "" & vbCrLf _
                                     & "   ) " & vbCrLf
        ' The second NOT clause is added only when both alternative values are positive, so the
        ' zeros left by an unresolved creditor group add no filter.
        If (lAlternativeTradeCreditor_GLAccountID > 0) And (lAlternativeTradeCreditor_GLLocationID > 0) Then
          GetSQL_FMS_CreditorInvoiceDist = GetSQL_FMS_CreditorInvoiceDist _
                                         & "   AND NOT ( " & vbCrLf _
                                         & "       [FMS_CreditorInvoiceDist].[GL_LocationID] = " & lAlternativeTradeCreditor_GLLocationID & "" & vbCrLf _
                                         & "   AND [FMS_CreditorInvoiceDist].[GL_AccountID] = " & lAlternativeTradeCreditor_GLAccountID & "" & vbCrLf _
                                         & "   ) " & vbCrLf
        End If
      End If

      ' Sorting by ID gives a fixed row order, which the callers rely on when they copy rows into
      ' arrays by index.
      GetSQL_FMS_CreditorInvoiceDist = GetSQL_FMS_CreditorInvoiceDist & " ORDER BY ID"

    Catch ex As Exception
      GetSQL_FMS_CreditorInvoiceDist = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
  End Function

  ''' <summary>
  ''' Returns the creditor group of the invoice's creditor, or 0 when no row is found or on error. A
  ''' creditor with no group, or an invoice with no matching creditor, yields DBNull, which makes
  ''' CLng throw; the catch reports it and returns 0.
  ''' </summary>
  Public Shared Function GetCreditorGroup(ByVal lCreditorInvoiceID As Long, _
                                          ByVal typConnection As clsConnectionVars) As Long

    Dim lngReturn As Long = 0

    Try

      Dim strSQL As String = ""
      strSQL &= " SELECT CreditorGroupID "
      strSQL &= " FROM FMS_CreditorInvoice" & vbTab
      strSQL &= " LEFT JOIN Creditor ON Creditor.ID = FMS_CreditorInvoice.CreditorID "
      strSQL &= " WHERE FMS_CreditorInvoice.ID = " & lCreditorInvoiceID

      Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case 0
          ' Only the first row is read. The WHERE on the invoice ID is expected to match at most
          ' one invoice.
          lngReturn = CLng(dtsDataset.Tables(0).Rows(0).Item("CreditorGroupID"))
        Case DBConnector.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                               typConnection.dbcConnector.GetErrorException, vbCritical)
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try

    Return lngReturn

  End Function

  ''' <summary>
  ''' Returns an invoice's lines as a DataView, optionally without trade-creditor lines. lCurrencyID
  ''' defaults to 0, which selects the operating-currency pair. An empty SQL string from an early
  ''' exit is passed on as is. Only an exception returns the empty default grid.
  ''' </summary>
  Public Shared Function GetGLDistributions(ByVal lCreditorInvoiceID As Long, _
                                            ByVal bExcludeTradeCreditor As Boolean, _
                                            ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal lCurrencyID As Long = 0) As DataView
    Try
      Dim strSQL As String = ""
      strSQL = GetSQL_FMS_CreditorInvoiceDist(lCreditorInvoiceID, _
                                               typConnection, _
                                               bExcludeTradeCreditor, _
                                               lCurrencyID)

      Return typConnection.dbcConnector.GetDataView(strSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
      Return GetDefaultGLDistribution(typConnection)

    End Try

  End Function


  ''' <summary>
  ''' Returns every line of the invoice as objects, never excluding trade-creditor lines. The return
  ''' variable starts as an empty array, so the catch path and an empty result both give an empty
  ''' array rather than Nothing.
  ''' </summary>
  Public Shared Function GetCreditorInvoiceDistributions(ByVal lCreditorInvoiceID As Long, _
                                                 ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInvoiceDist()

    GetCreditorInvoiceDistributions = New cls_FMS_CreditorInvoiceDist() {}

    Try

      Dim strSQL As String = ""
      Dim a_typFMS_CreditorInvoiceDist(-1) As cls_FMS_CreditorInvoiceDist
      strSQL = GetSQL_FMS_CreditorInvoiceDist(lCreditorInvoiceID, _
                                              typConnection)

      Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case 0
          Dim lRow As Integer = 0

          For lRow = 0 To dtsDataset.Tables(0).Rows.Count - 1
            ' Grows the array by one element for each row, copying it each time, and then fills
            ' the new last slot.
            ReDim Preserve a_typFMS_CreditorInvoiceDist(a_typFMS_CreditorInvoiceDist.Length)

            a_typFMS_CreditorInvoiceDist(a_typFMS_CreditorInvoiceDist.Length - 1) = Populate_FMS_CreditorInvoiceDist(dtsDataset, _
                                                                                                 typConnection, _
                                                                                                 lRow)
          Next

        Case DBConnector.TrueFalseErrorType.Error
          ' ERROR
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)

      End Select

      Return a_typFMS_CreditorInvoiceDist

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try

  End Function

  ''' <summary>
  ''' Replaces the invoice's array with one object per row of the view. A count of 0 makes ReDim
  ''' (-1), which is an empty array. lRow indexes the first table of the view's DataSet, not the
  ''' view, so the array follows table order rather than any sort or filter set on the view.
  ''' </summary>
  Public Shared Sub PopulateDistributions(ByVal typInvoice As cls_FMS_CreditorInvoice, _
                                          ByVal dtvDataView As DataView, _
                                          ByVal typConnection As clsConnectionVars)
    Try

      ReDim typInvoice.InvoiceDistributions(dtvDataView.Count - 1)

      Dim lRow As Integer
      For lRow = 0 To dtvDataView.Count - 1
        Dim typInvoiceDist As cls_FMS_CreditorInvoiceDist = Populate_FMS_CreditorInvoiceDist(dtvDataView.Table.DataSet, typConnection, lRow)
        typInvoice.InvoiceDistributions(lRow) = typInvoiceDist
      Next

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
  End Sub


End Class

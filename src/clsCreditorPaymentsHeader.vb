' Reads, writes and deletes rows of the FMS_CreditorPaymentsHeader table, mostly by building T-SQL
' text that callers run through typConnection.dbcConnector. A load goes from
' GetFMS_CreditorPaymentsHeader through GetSQL_FMS_CreditorPaymentsHeader and the connector's
' GetDataSet into Populate_FMS_CreditorPaymentsHeader, which copies one row into a
' cls_FMS_CreditorPaymentsHeader. Update_FMS_CreditorPaymentsHeader is the one method here that
' writes directly, by executing the text from GetSQL_Update_FMS_CreditorPaymentsHeader. The other
' GetSQL_ builders only return text and leave execution and ordering to the caller. Every method
' reports exceptions through typConnection.chlHandler.Err_Handler, and each SQL builder then
' returns an EXEC LogCriticalError call naming the failing method in place of its usual text.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
''' <summary>
''' Every member is Shared, so the class is used without an instance, and typConnection supplies
''' both the database connector and the error handler to each call.
''' </summary>
Public Class clsCreditorPaymentsHeader

#Region "Populate Functions"

   ''' <summary>
   ''' Populates a FMS_CreditorPaymentsHeader object with values taken
   ''' from a given DataSet.
   ''' </summary>
   ''' <param name="dtsDataset" type="System.Data.DataSet">
   ''' <para>
   ''' The DataSet to take the values from.
   ''' </para>
   ''' </param>
   ''' <param name="typConnection" type="clsConnectionVars">
   ''' <para>
   ''' The database connection of the calling application.
   ''' </para>
   ''' </param>
   ''' <param name="lRow" type="long"> 
   ''' <para>
   ''' 	Optional parameter. 
   ''' 	If the DataSet contains more than one record,
   ''' 	then 'lRow' specifies the row from which the FMS_CreditorPaymentsHeader object
   ''' 	is  populated.
   ''' </para>
   ''' </param>
   ''' <returns>
   ''' populated FMS_CreditorPaymentsHeader object
   ''' </returns>
   ''' <remarks>
   ''' 
   ''' </remarks>
   Public Shared Function Populate_FMS_CreditorPaymentsHeader(
   ByVal dtsDataset As DataSet,
   ByVal typConnection As clsConnectionVars,
   Optional ByVal lRow As Long = 0) As cls_FMS_CreditorPaymentsHeader


       ' Created before the Try so an object always comes back. On an empty dataset, a dataset
       ' error or an exception, the caller gets this object with whatever fields were set before
       ' the failure.
       Dim typFMS_CreditorPaymentsHeader As New cls_FMS_CreditorPaymentsHeader

       Try

           'Evaluate the Dataset
           Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

               ' DatasetIsEmpty gives a three-way result, and False means there are rows to read.
               ' A True result has no Case, so an empty result returns the default object without
               ' reporting anything.
               Case TrueFalseErrorType.False

                   ' lRow is not range-checked here. With the default 0, the first row of the
                   ' first table is read, and a value past the last row raises an exception that
                   ' the Catch reports.
                   With dtsDataset.Tables(0).Rows(lRow)

                       ' Only PaymentDate and CreatedDate are guarded against DBNull. A NULL in
                       ' any column read with CLng, CDec, CInt or CStr makes that conversion
                       ' throw, so every field after it keeps its default. Columns read with
                       ' ToString turn NULL into an empty string instead.
                       typFMS_CreditorPaymentsHeader.ID = CLng(.Item("ID"))
                       typFMS_CreditorPaymentsHeader.PaymentNo = .Item("PaymentNo").ToString
                       typFMS_CreditorPaymentsHeader.FolioNo = .Item("FolioNo").ToString
                       ' A NULL PaymentDate leaves the property at the value the new object
                       ' already holds, rather than throwing.
                       If Not IsDBNull(.Item("PaymentDate")) Then
                           typFMS_CreditorPaymentsHeader.PaymentDate = CDate(.Item("PaymentDate"))
                       End If
                       typFMS_CreditorPaymentsHeader.CreditorID = CLng(.Item("CreditorID"))
                       typFMS_CreditorPaymentsHeader.PaymentReference = .Item("PaymentReference").ToString
                       typFMS_CreditorPaymentsHeader.PaymentMethodID = CLng(.Item("PaymentMethodID"))
                       typFMS_CreditorPaymentsHeader.BankAccountID = CLng(.Item("BankAccountID"))
                       typFMS_CreditorPaymentsHeader.StatusID = CLng(.Item("StatusID"))
                       typFMS_CreditorPaymentsHeader.BulkPaymentID = CLng(.Item("BulkPaymentID"))
                       typFMS_CreditorPaymentsHeader.TotalAmount = CDec(.Item("TotalAmount"))
                       If Not IsDBNull(.Item("CreatedDate")) Then
                           typFMS_CreditorPaymentsHeader.CreatedDate = CDate(.Item("CreatedDate"))
                       End If
                       typFMS_CreditorPaymentsHeader.IsDistributed = CInt(.Item("IsDistributed"))
                       ' These names differ in case from the [UnallocatedCash] and
                       ' [UnallocatedAdjustment] columns selected by
                       ' GetSQL_FMS_CreditorPaymentsHeader. The lookup still succeeds because
                       ' DataTable column lookup falls back to a case-insensitive match.
                       typFMS_CreditorPaymentsHeader.UnAllocatedCash = CDec(.Item("UnAllocatedCash"))
                       typFMS_CreditorPaymentsHeader.UnAllocatedAdjustment = CDec(.Item("UnAllocatedAdjustment"))
                       typFMS_CreditorPaymentsHeader.BatchReferenceNo = CStr(.Item("BatchReferenceNo"))
                       typFMS_CreditorPaymentsHeader.GLPeriodID = CLng(.Item("GLPeriodID"))
                       typFMS_CreditorPaymentsHeader.ChequeID = CLng(.Item("ChequeID"))
                       ' These last six columns are assigned without an explicit conversion, so
                       ' VB's implicit conversion to each property's type decides how the stored
                       ' value is taken.
                       typFMS_CreditorPaymentsHeader.ReconciliatedFlag = .Item("ReconciliatedFlag")
                       typFMS_CreditorPaymentsHeader.AutoCalculateFlag = .Item("AutoCalculateFlag")
                       typFMS_CreditorPaymentsHeader.RemittancePrinted = .Item("RemittancePrinted")
                       typFMS_CreditorPaymentsHeader.VoucherPrinted = .Item("VoucherPrinted")
                       typFMS_CreditorPaymentsHeader.CurrencyID = .Item("CurrencyID")
                       typFMS_CreditorPaymentsHeader.ExchangeRate = .Item("ExchangeRate")
                   End With

               ' A dataset error is reported with the connector's stored exception, and the
               ' still-unpopulated object is returned.
               Case TrueFalseErrorType.Error

                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                   typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

           End Select

       Catch ex As Exception

           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

       Return typFMS_CreditorPaymentsHeader

   End Function

#End Region

#Region "Insert/Update Functions"
   ''' <summary>
   ''' Updates FMS_CreditorPaymentsHeader in the database.
   ''' </summary>
   ''' <param name="typFMS_CreditorPaymentsHeader" type="cls_FMS_CreditorPaymentsHeader">
   ''' <para>
   ''' The FMS_CreditorPaymentsHeader to update.
   ''' </para>
   ''' </param>
   ''' <param name="typConnection" type="clsConnectionVars">
   ''' <para>
   ''' The database connection of the calling application.
   ''' </para>
   ''' </param>
   ''' <returns>
   ''' True: Successful
   ''' False: Otherwise
   ''' </returns>
   ''' <remarks>
   ''' </remarks>
   Public Shared Function Update_FMS_CreditorPaymentsHeader(
   ByVal typFMS_CreditorPaymentsHeader As cls_FMS_CreditorPaymentsHeader,
   ByVal bIsPreCreditorPayment As Boolean,
   ByVal typConnection As clsConnectionVars) As Boolean

       ' Starts as False, so every path other than a successful ExecSQL returns False, including a
       ' thrown exception.
       Update_FMS_CreditorPaymentsHeader = False

       ' If GetSQL_Update_FMS_CreditorPaymentsHeader hits an exception, it returns an EXEC
       ' LogCriticalError call, and that call is what ExecSQL then runs. In that case the Boolean
       ' result reflects that call, not an update.
       Try

           'Declare the SQL string
           Dim sSQL As String = ""

           'Get the SQL statement
           sSQL = GetSQL_Update_FMS_CreditorPaymentsHeader(typFMS_CreditorPaymentsHeader, bIsPreCreditorPayment, typConnection)

           'Execute the SQL string
           If typConnection.dbcConnector.ExecSQL(sSQL) Then

               'Update was successful
               Update_FMS_CreditorPaymentsHeader = True

           Else

               'Update was not successful
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
               typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

           End If

       Catch ex As Exception

           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function

#End Region

#Region "Get SQL Functions"

#Region "Insert SQL Function"

   ''' <summary>
   ''' Returns the SQL string for inserting a record into the
   ''' FMS_CreditorPaymentsHeader.
   ''' </summary>
   ''' <param name="typFMS_CreditorPaymentsHeader" type="cls_FMS_CreditorPaymentsHeader">
   ''' <para>
   ''' 	The FMS_CreditorPaymentsHeader for which the insert SQL is required
   ''' </para>
   ''' </param>
   ''' <param name="bIsPreCreditorPayment" type="Boolean">
   ''' <para>
   ''' 	Whether the insert SQL is used when adding a new Pre Creditor Payment
   ''' </para>
   ''' </param>
   ''' <param name="typConnection" type="clsConnectionVars">
   ''' <para>
   ''' The database connection of the calling application.
   ''' </para>
   ''' </param>
   ''' <returns>
   ''' <para>
   ''' 	The SQL string for inserting for the FMS_CreditorPaymentsHeader
   ''' </para>
   ''' </returns>
   ''' <remarks>
   ''' </remarks>
   Public Shared Function GetSQL_Insert_FMS_CreditorPaymentsHeader(
   ByVal typFMS_CreditorPaymentsHeader As cls_FMS_CreditorPaymentsHeader,
   ByVal bIsPreCreditorPayment As Boolean,
   ByVal bDoNotGenerate As Boolean,
   ByVal typConnection As clsConnectionVars) As String

       ' Builds one batch: two variable declarations, their assignment, and then a single INSERT
       ' that reads them. The whole string must be executed together for the variables to be in
       ' scope. The text does not return the new row's ID.
       GetSQL_Insert_FMS_CreditorPaymentsHeader = ""

       Try

           GetSQL_Insert_FMS_CreditorPaymentsHeader &= " DECLARE  @CreditorPaymentNo  AS NVARCHAR(50) "
           GetSQL_Insert_FMS_CreditorPaymentsHeader &= " DECLARE  @FolioNo  AS NVARCHAR(50) "

           ' bDoNotGenerate takes precedence over bIsPreCreditorPayment. The object's own
           ' PaymentNo and FolioNo are used, and neither number generator in clsCreditorPayment is
           ' called.
           If bDoNotGenerate Then

               ' On this path both numbers come only from the object, formatted through Str2SQL,
               ' with no generated value involved.
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= " SET  @CreditorPaymentNo  = " & typConnection.dbcConnector.Str2SQL(typFMS_CreditorPaymentsHeader.PaymentNo) & vbCrLf
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= " SET  @FolioNo  = " & typConnection.dbcConnector.Str2SQL(typFMS_CreditorPaymentsHeader.FolioNo) & vbCrLf
           Else

               ' The text returned by the clsCreditorPayment generator is spliced inside
               ' parentheses as the variable's value, so it runs as part of this batch when the
               ' batch executes.
               If bIsPreCreditorPayment Then

                   ' A pre creditor payment is stored with an empty PaymentNo. That is the
                   ' condition the regular path of GetSQL_Update_FMS_CreditorPaymentsHeader later
                   ' tests with ISNULL([PaymentNo], '') = '' before assigning a number.
                   GetSQL_Insert_FMS_CreditorPaymentsHeader &= " SET  @CreditorPaymentNo  = '' " & vbCrLf
                   GetSQL_Insert_FMS_CreditorPaymentsHeader &= " SET  @FolioNo  = (" & clsCreditorPayment.GetPreCreditorPaymentNo(typConnection) & ") " & vbCrLf

               Else

                   ' A regular payment gets the reverse of the pre path: a generated PaymentNo and
                   ' an empty FolioNo.
                   GetSQL_Insert_FMS_CreditorPaymentsHeader &= " SET  @CreditorPaymentNo  = (" & clsCreditorPayment.GetCreditorPaymentNo(typConnection) & ") " & vbCrLf
                   GetSQL_Insert_FMS_CreditorPaymentsHeader &= " SET  @FolioNo  = '' " & vbCrLf
               End If
           End If


           With typFMS_CreditorPaymentsHeader

               ' The column list and the VALUES list below are matched by position only, with 23
               ' entries each. Adding or moving a column means changing both lists at the same
               ' place. [ID] appears in neither list.
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= " INSERT INTO [FMS_CreditorPaymentsHeader] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= " ( "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= "  [PaymentNo] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [FolioNo] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [PaymentDate] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [CreditorID] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [PaymentReference] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [PaymentMethodID] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [BankAccountID] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [StatusID] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [BulkPaymentID] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [TotalAmount] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [CreatedDate] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [IsDistributed] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [UnallocatedCash] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [UnallocatedAdjustment] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [BatchReferenceNo] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [GLPeriodID] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [ChequeID] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [ReconciliatedFlag] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [AutoCalculateFlag] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [RemittancePrinted] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [VoucherPrinted] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [CurrencyID] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", [ExchangeRate] "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= " ) "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= " VALUES "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= " ( "

               ' The two variables set above supply PaymentNo and FolioNo on every path. The
               ' object's own values reach these columns only through the bDoNotGenerate branch.
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= "   @CreditorPaymentNo "

               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ",  @FolioNo "
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & .CreditorID
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & typConnection.dbcConnector.Str2SQL(.PaymentReference)
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & .PaymentMethodID
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & .BankAccountID
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & .StatusID
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & .BulkPaymentID
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & .TotalAmount
               ' CreatedDate takes the server's getdate() at insert time, and the object's
               ' CreatedDate is not written. GetSQL_Update_FMS_CreditorPaymentsHeader later keeps
               ' this stored value.
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", getdate() " & vbCrLf
               ' Flag properties are written as CInt of their value, so the stored number is
               ' whatever integer the property's type converts to.
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & CInt(.IsDistributed)
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & .UnAllocatedCash
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & .UnAllocatedAdjustment
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & typConnection.dbcConnector.Str2SQL(.BatchReferenceNo)
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & .GLPeriodID
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & .ChequeID
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & CInt(.ReconciliatedFlag)
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & CInt(.AutoCalculateFlag)
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & CInt(.RemittancePrinted)
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & CInt(.VoucherPrinted)
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & .CurrencyID
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= ", " & .ExchangeRate
               GetSQL_Insert_FMS_CreditorPaymentsHeader &= " ) "

           End With

       Catch ex As Exception

           ' On an exception the partly built text is discarded and replaced by a call naming this
           ' method. The caller therefore never receives a truncated INSERT.
           GetSQL_Insert_FMS_CreditorPaymentsHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function
#End Region

#Region "Update SQL Function"
   ''' <summary>
   ''' Returns the SQL string for updating a record
   ''' in the FMS_CreditorPaymentsHeader.
   ''' </summary>
   ''' <param name="typFMS_CreditorPaymentsHeader" type="cls_FMS_CreditorPaymentsHeader">
   ''' <para>
   ''' The FMS_CreditorPaymentsHeader to update.
   ''' </para>
   ''' </param>
   ''' <param name="bIsPreCreditorPayment" type="Boolean">
   ''' <para>
   ''' Whether the update SQL is used when adding new pre creditor payment
   ''' </para>
   ''' </param>
   ''' <param name="typConnection" type="clsConnectionVars">
   ''' <para>
   ''' The database connection of the calling application.
   ''' </para>
   ''' </param>
   ''' <returns>
   ''' <para>
   ''' The SQL string for updating the FMS_CreditorPaymentsHeader's values.
   ''' </para>
   ''' </returns>
   ''' <remarks>
   ''' 
   ''' </remarks>
   Public Shared Function GetSQL_Update_FMS_CreditorPaymentsHeader( _
ByVal typFMS_CreditorPaymentsHeader As cls_FMS_CreditorPaymentsHeader, _
ByVal bIsPreCreditorPayment As Boolean,
ByVal typConnection As clsConnectionVars) As String

       ' Produces a DECLARE, a SET and one UPDATE in a single batch, keyed by the object's ID.
       GetSQL_Update_FMS_CreditorPaymentsHeader = ""

       Try


           GetSQL_Update_FMS_CreditorPaymentsHeader &= " DECLARE  @CreditorPaymentNo  AS NVARCHAR(50) " & vbCrLf
           ' The next payment number is evaluated on every call, even on the pre creditor payment
           ' path where @CreditorPaymentNo is never read. Only the CASE expressions of a regular
           ' payment use it.
           GetSQL_Update_FMS_CreditorPaymentsHeader &= " SET  @CreditorPaymentNo  = (" & clsCreditorPayment.GetCreditorPaymentNo(typConnection) & ") " & vbCrLf


           With typFMS_CreditorPaymentsHeader

               GetSQL_Update_FMS_CreditorPaymentsHeader &= " UPDATE [FMS_CreditorPaymentsHeader] "
               GetSQL_Update_FMS_CreditorPaymentsHeader &= " SET "

               ' A pre creditor payment writes the object's PaymentNo and FolioNo exactly as held,
               ' so the caller controls both values on this path.
               If bIsPreCreditorPayment Then

                   GetSQL_Update_FMS_CreditorPaymentsHeader &= "  [PaymentNo] = " & typConnection.dbcConnector.Str2SQL(.PaymentNo)
                   GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [FolioNo] = " & typConnection.dbcConnector.Str2SQL(.FolioNo)

               Else

                   ' A regular payment keeps the payment number and FolioNo it has stored. One
                   ' stored without a payment number (a draft being committed) takes the freshly
                   ' generated number, and its FolioNo is cleared.
                   GetSQL_Update_FMS_CreditorPaymentsHeader &= "  [PaymentNo] = CASE WHEN ISNULL([PaymentNo], '') = '' THEN @CreditorPaymentNo ELSE [PaymentNo] END "
                   ' T-SQL evaluates every SET expression against the row as it was before the
                   ' UPDATE. So this CASE tests the old PaymentNo, and a draft's FolioNo is
                   ' cleared even though PaymentNo is filled in by the same statement.
                   GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [FolioNo] = CASE WHEN ISNULL([PaymentNo], '') = '' THEN '' ELSE [FolioNo] END "

               End If

               ' From here on every listed column is overwritten from the object. A caller
               ' changing one field must start from a fully loaded header, for example from
               ' GetFMS_CreditorPaymentsHeader, or unset properties replace the stored values.
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [CreditorID] = " & .CreditorID
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [PaymentReference] = " & typConnection.dbcConnector.Str2SQL(.PaymentReference)
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [PaymentMethodID] = " & .PaymentMethodID
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [BankAccountID] = " & .BankAccountID
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [StatusID] = " & .StatusID
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [BulkPaymentID] = " & .BulkPaymentID
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [TotalAmount] = " & .TotalAmount
               ' Every update keeps the stored CreatedDate. The value held on the object is
               ' ignored.
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [CreatedDate] = [CreatedDate] "
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [IsDistributed] = " & CInt(.IsDistributed)
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [UnAllocatedCash] = " & .UnAllocatedCash
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [UnAllocatedAdjustment] = " & .UnAllocatedAdjustment
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [BatchReferenceNo] = " & typConnection.dbcConnector.Str2SQL(.BatchReferenceNo)
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [GLPeriodID] = " & .GLPeriodID
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [ChequeID] = " & .ChequeID
               ' [ReconciliatedFlag] is not in this SET list, so an update leaves the stored value
               ' untouched whatever the object holds.
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [AutoCalculateFlag] = " & CInt(.AutoCalculateFlag)
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [RemittancePrinted] = " & CInt(.RemittancePrinted)
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [VoucherPrinted] = " & CInt(.VoucherPrinted)
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [CurrencyID] = " & .CurrencyID
               GetSQL_Update_FMS_CreditorPaymentsHeader &= ", [ExchangeRate] = " & .ExchangeRate

               ' The row is chosen by the object's ID alone, and an ID that matches no row makes
               ' the UPDATE change nothing.
               GetSQL_Update_FMS_CreditorPaymentsHeader &= " WHERE "
               GetSQL_Update_FMS_CreditorPaymentsHeader &= " [ID] "
               GetSQL_Update_FMS_CreditorPaymentsHeader &= " = "
               GetSQL_Update_FMS_CreditorPaymentsHeader &= .ID

           End With


       Catch ex As Exception

           GetSQL_Update_FMS_CreditorPaymentsHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function
#End Region

#Region "Delete SQL Functions"


   ''' <summary>
   ''' Returns only the DELETE text for the one header whose ID is given; executing it is left to
   ''' the caller.
   ''' </summary>
   Public Shared Function GetSQL_Delete_FMS_CreditorPaymentsHeader( _
   ByVal lPaymentsHeaderID As Long, _
       ByVal typConnection As clsConnectionVars) As String

       GetSQL_Delete_FMS_CreditorPaymentsHeader = ""

       Try

           GetSQL_Delete_FMS_CreditorPaymentsHeader = " DELETE [FMS_CreditorPaymentsHeader] "
           GetSQL_Delete_FMS_CreditorPaymentsHeader &= " WHERE "
           GetSQL_Delete_FMS_CreditorPaymentsHeader &= " [ID] = " & lPaymentsHeaderID

       Catch ex As Exception

           GetSQL_Delete_FMS_CreditorPaymentsHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function

   ''' <summary>
   ''' Deletes every header sharing the given BulkPaymentID, so one statement can remove many rows,
   ''' or none when nothing matches.
   ''' </summary>
   Public Shared Function GetSQL_Delete_FMS_CreditorPaymentsHeader_WithBulkPaymentID( _
       ByVal lBulkPaymentID As Long, _
           ByVal typConnection As clsConnectionVars) As String

       GetSQL_Delete_FMS_CreditorPaymentsHeader_WithBulkPaymentID = ""

       Try

           GetSQL_Delete_FMS_CreditorPaymentsHeader_WithBulkPaymentID = " DELETE [FMS_CreditorPaymentsHeader] "
           GetSQL_Delete_FMS_CreditorPaymentsHeader_WithBulkPaymentID &= " WHERE "
           GetSQL_Delete_FMS_CreditorPaymentsHeader_WithBulkPaymentID &= " [BulkPaymentID] = " & lBulkPaymentID

       Catch ex As Exception

           GetSQL_Delete_FMS_CreditorPaymentsHeader_WithBulkPaymentID = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function

#End Region
#Region "Others"


   ''' <summary>
   ''' sCondition is appended directly after the FROM clause, so it must carry its own leading space
   ''' and keyword, as in " WHERE [ID] = 5" built by GetFMS_CreditorPaymentsHeader. The default
   ''' empty string selects every row. The selected columns are the ones
   ''' Populate_FMS_CreditorPaymentsHeader reads by name.
   ''' </summary>
   Public Shared Function GetSQL_FMS_CreditorPaymentsHeader(ByVal typConnection As clsConnectionVars, _
   Optional ByVal sCondition As String = "") As String

       GetSQL_FMS_CreditorPaymentsHeader = ""

       Try

           GetSQL_FMS_CreditorPaymentsHeader = " SELECT "
           GetSQL_FMS_CreditorPaymentsHeader &= "  [ID] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [PaymentNo] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [FolioNo] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [PaymentDate] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [CreditorID] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [PaymentReference] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [PaymentMethodID] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [BankAccountID] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [StatusID] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [BulkPaymentID] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [TotalAmount] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [CreatedDate] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [IsDistributed] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [UnallocatedCash] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [UnallocatedAdjustment] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [BatchReferenceNo] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [GLPeriodID] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [ChequeID] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [ReconciliatedFlag] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [AutoCalculateFlag] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [RemittancePrinted] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [VoucherPrinted] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [CurrencyID] "
           GetSQL_FMS_CreditorPaymentsHeader &= ", [ExchangeRate] "
           GetSQL_FMS_CreditorPaymentsHeader &= " FROM [FMS_CreditorPaymentsHeader] "
           GetSQL_FMS_CreditorPaymentsHeader &= sCondition

       Catch ex As Exception

           GetSQL_FMS_CreditorPaymentsHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function


   Public Shared Function GetSQL_FMS_CreditorPaymentsHeader_PaymentNo(ByVal typConnection As clsConnectionVars, _
   Optional ByVal sCondition As String = "") As String

       GetSQL_FMS_CreditorPaymentsHeader_PaymentNo = ""

       Try

           GetSQL_FMS_CreditorPaymentsHeader_PaymentNo = " DECLARE  @CreditorPaymentsHeaderPaymentNo  AS NVARCHAR(50) "
           GetSQL_FMS_CreditorPaymentsHeader_PaymentNo &= " SET  @CreditorPaymentsHeaderPaymentNo  = ("
           GetSQL_FMS_CreditorPaymentsHeader_PaymentNo &= " SELECT "
           GetSQL_FMS_CreditorPaymentsHeader_PaymentNo &= "[PaymentNo] "
           GetSQL_FMS_CreditorPaymentsHeader_PaymentNo &= " FROM [FMS_CreditorPaymentsHeader] "
           GetSQL_FMS_CreditorPaymentsHeader_PaymentNo &= sCondition & " )" & vbCrLf

       Catch ex As Exception

           GetSQL_FMS_CreditorPaymentsHeader_PaymentNo = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function


   Public Shared Function GetSQL_FMS_CreditorPaymentsHeader_FolioNo(ByVal typConnection As clsConnectionVars, _
   Optional ByVal sCondition As String = "") As String

       GetSQL_FMS_CreditorPaymentsHeader_FolioNo = ""

       Try

           GetSQL_FMS_CreditorPaymentsHeader_FolioNo = " DECLARE  @CreditorPaymentsHeaderFolioNo  AS NVARCHAR(50) "
           GetSQL_FMS_CreditorPaymentsHeader_FolioNo &= " SET  @CreditorPaymentsHeaderFolioNo  = ("
           GetSQL_FMS_CreditorPaymentsHeader_FolioNo &= " SELECT "
           GetSQL_FMS_CreditorPaymentsHeader_FolioNo &= "[FolioNo] "
           GetSQL_FMS_CreditorPaymentsHeader_FolioNo &= " FROM [FMS_CreditorPaymentsHeader] "
           GetSQL_FMS_CreditorPaymentsHeader_FolioNo &= sCondition & " )" & vbCrLf

       Catch ex As Exception

           GetSQL_FMS_CreditorPaymentsHeader_FolioNo = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function

   ''' <summary>
   ''' Sets ABA_FILE_CreatedFlag on either the creditor payments header table or the prompt payment
   ''' table, as chosen by eDDEFTPaymentType. lPaymentHeaderID is therefore the row ID in whichever
   ''' table is chosen.
   ''' </summary>
   Public Shared Function GetSQL_Update_ABA_FILE_CreatedFlag(ByVal lPaymentHeaderID As Long,
   ByVal ynYesNo As YesNoType,
   ByVal eDDEFTPaymentType As eDDEFTPaymentType,
   ByVal typConnection As clsConnectionVars) As String

       GetSQL_Update_ABA_FILE_CreatedFlag = ""
       Dim sTableName As String = ""
       ' The table is chosen before the Try, so this choice is outside the error handling used for
       ' building the text.
       Select Case eDDEFTPaymentType
           Case Global.DBStructure.eDDEFTPaymentType.Payment
               sTableName = "[FMS_CreditorPaymentsHeader]"
           Case Global.DBStructure.eDDEFTPaymentType.PromptPayment
               sTableName = "[FMS_PromptPayment]"
       End Select

       Try

           GetSQL_Update_ABA_FILE_CreatedFlag &= " UPDATE " & sTableName & " "
           GetSQL_Update_ABA_FILE_CreatedFlag &= " SET "
           GetSQL_Update_ABA_FILE_CreatedFlag &= " [ABA_FILE_CreatedFlag] = " & Val(ynYesNo)
           GetSQL_Update_ABA_FILE_CreatedFlag &= " WHERE "
           GetSQL_Update_ABA_FILE_CreatedFlag &= " [ID] = " & lPaymentHeaderID

       Catch ex As Exception

           GetSQL_Update_ABA_FILE_CreatedFlag = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function


#End Region

#End Region

#Region "Get Methods"
   ''' <summary>
   ''' Builds the ID clause and delegates to the overload below. For ID 42 the executed query ends
   ''' in "FROM [FMS_CreditorPaymentsHeader]  WHERE [ID] = 42".
   ''' </summary>
   Public Shared Function GetFMS_CreditorPaymentsHeader(ByVal lFMS_CreditorPaymentsHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorPaymentsHeader

       GetFMS_CreditorPaymentsHeader = New cls_FMS_CreditorPaymentsHeader
       Try
           GetFMS_CreditorPaymentsHeader = GetFMS_CreditorPaymentsHeader(" WHERE [ID] = " & lFMS_CreditorPaymentsHeaderID, typConnection)
       Catch ex As Exception

           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function
   ''' <summary>
   ''' sSearchClause goes straight to GetSQL_FMS_CreditorPaymentsHeader, so it follows the same
   ''' leading-space and WHERE rules. When it matches several rows, only the first is populated,
   ''' because Populate_FMS_CreditorPaymentsHeader is called with its default row 0.
   ''' </summary>
   Public Shared Function GetFMS_CreditorPaymentsHeader(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorPaymentsHeader

       GetFMS_CreditorPaymentsHeader = New cls_FMS_CreditorPaymentsHeader
       Try

           Dim sSQL As String = ""

           sSQL = GetSQL_FMS_CreditorPaymentsHeader(typConnection, sSearchClause)

           ' GetDataSet's result goes straight into Populate_FMS_CreditorPaymentsHeader, which
           ' handles the empty and error cases itself, so no dataset check is made here.
           GetFMS_CreditorPaymentsHeader = Populate_FMS_CreditorPaymentsHeader( _
           typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
           ' Withholding tax data is attached only when that module is installed. The form is
           ' looked up by the loaded header's ID, which is still the new object's value when no
           ' row was found.
           If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.WithholdingTax, typConnection, False) Then
               With GetFMS_CreditorPaymentsHeader
                   .WithholdingTaxForm = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(eWTReferenceType.Creditor_Payment, .ID, typConnection)
                   ' A form ID above 0 sets both _IsWithholdingTax and _WasWithholdingTax to Yes.
                   ' Otherwise both keep the values the new object started with.
                   If .WithholdingTaxForm.ID > 0 Then
                       ._IsWithholdingTax = YesNoType.Yes
                       ._WasWithholdingTax = YesNoType.Yes
                   End If
               End With
           End If

       Catch ex As Exception

           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function

   ''' <summary>
   ''' Returns True when any other header row, one whose ID is not lExceptID, already references
   ''' lChequeID. Passing the ID of the payment being edited stops that payment from matching
   ''' itself. No match, a dataset error or an exception all end without a Return, so the Boolean
   ''' default False comes back.
   ''' </summary>
   Public Shared Function IsChequeUsed(ByVal lChequeID As Long, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean

       Try

           Dim sSQL As String = ""
           Dim dtsDataset As DataSet = Nothing

           sSQL = " SELECT ID FROM FMS_CreditorPaymentsHeader "
           sSQL &= " WHERE ChequeID = " & lChequeID
           ' Because the comparison is <>, a lExceptID that matches no row excludes nothing.
           sSQL &= " AND ID <> " & lExceptID

           dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

           Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

               Case TrueFalseErrorType.False
                   Return True

               Case TrueFalseErrorType.Error

                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                   typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

           End Select

       Catch ex As Exception
           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
          MsgBoxStyle.Critical)
       End Try

   End Function

   ''' <summary>
   ''' Builds a one-column UPDATE that sets IsDistributed for one header to the integer value of the
   ''' YesNoType member, leaving other columns alone. The text ends with a line break so further
   ''' statements can be appended after it.
   ''' </summary>
   Public Shared Function GetSQL_UpdateCreditorPaymentsDistributedFlag(ByVal lCreditorPaymentID As Long, ByVal ynValue As YesNoType, typConnection As clsConnectionVars) As String

       GetSQL_UpdateCreditorPaymentsDistributedFlag = ""

       Try

           GetSQL_UpdateCreditorPaymentsDistributedFlag = " UPDATE [FMS_CreditorPaymentsHeader] "
           GetSQL_UpdateCreditorPaymentsDistributedFlag &= " SET "
           GetSQL_UpdateCreditorPaymentsDistributedFlag &= " [IsDistributed] = " & CInt(ynValue) & " "
           GetSQL_UpdateCreditorPaymentsDistributedFlag &= " WHERE "
           GetSQL_UpdateCreditorPaymentsDistributedFlag &= " [ID] = " & lCreditorPaymentID & " " & vbCrLf

       Catch ex As Exception

           GetSQL_UpdateCreditorPaymentsDistributedFlag = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try
   End Function

   ''' <summary>
   ''' Reads the stored PaymentNo of one header directly. The result is an empty string when no row
   ''' matches, on a dataset error, on an exception, or when the column is NULL, since
   ''' DBNull.ToString returns an empty string. A pre creditor payment inserted without
   ''' bDoNotGenerate also reads as empty here.
   ''' </summary>
   Public Shared Function GetPaymentNo(ByVal lCreditorPaymentID As Long, typConnection As clsConnectionVars) As String

       GetPaymentNo = ""

       Try

           Dim sSQL As String = ""
           Dim dtsDataset As DataSet

           sSQL = "SELECT [PaymentNo] FROM FMS_CreditorPaymentsHeader WHERE [ID] = " & lCreditorPaymentID

           With typConnection.dbcConnector

               dtsDataset = .GetDataSet(sSQL)

               Select Case .DatasetIsEmpty(dtsDataset)
                   Case TrueFalseErrorType.False

                       ' Only the first row of the result is read.
                       GetPaymentNo = dtsDataset.Tables(0).Rows(0).Item("PaymentNo").ToString

                   Case TrueFalseErrorType.Error

                       typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                       .GetErrorException, MsgBoxStyle.Critical)

               End Select

           End With

       Catch ex As Exception

           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function

   ''' <summary>
   ''' Same lookup as GetPaymentNo but for [FolioNo], with the same empty-string results. A regular
   ''' payment inserted by GetSQL_Insert_FMS_CreditorPaymentsHeader without bDoNotGenerate has an
   ''' empty FolioNo.
   ''' </summary>
   Public Shared Function GetFolioNo(ByVal lCreditorPaymentID As Long, typConnection As clsConnectionVars) As String

       GetFolioNo = ""

       Try

           Dim sSQL As String = ""
           Dim dtsDataset As DataSet

           sSQL = "SELECT [FolioNo] FROM FMS_CreditorPaymentsHeader WHERE [ID] = " & lCreditorPaymentID

           With typConnection.dbcConnector

               dtsDataset = .GetDataSet(sSQL)

               Select Case .DatasetIsEmpty(dtsDataset)
                   Case TrueFalseErrorType.False

                       GetFolioNo = dtsDataset.Tables(0).Rows(0).Item("FolioNo").ToString

                   Case TrueFalseErrorType.Error

                       typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                       .GetErrorException, MsgBoxStyle.Critical)

               End Select

           End With

       Catch ex As Exception

           typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, _
           MsgBoxStyle.Critical)

       End Try

   End Function

#End Region


End Class

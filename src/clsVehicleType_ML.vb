' Builds INSERT, UPDATE, DELETE and SELECT statements for the per-language vehicle type table and
' runs an add-or-update against it. Update_TMS_VehicleType_ML asks IsExist_TMS_VehicleType_ML
' whether a row exists for the type and current language. IsExist_TMS_VehicleType_ML runs the
' SELECT builder with a type and language filter to find out. Update_TMS_VehicleType_ML then
' executes the update or insert text in a transaction. If building throws, each builder returns a
' LogCriticalError call instead of its statement.
Imports CentralHandlerLibrary
Imports DBConnector


Public Class clsVehicleType_ML

    Public Shared Function GetSQL_Insert_TMS_VehicleType_ML(ByVal typTMS_VehicleType As cls_TMS_VehicleType, ByVal typConnection As clsConnectionVars) As String

        'RETURNS SQL TO INSERT NEW TMS_VehicleType_ML RECORD
        Dim sSQL As String = ""

        Try
            'POPULATE TYPE
            With typTMS_VehicleType
              sSQL = " INSERT INTO [TMS_VehicleType_ML] "
              sSQL = sSQL & " ( "
              sSQL = sSQL & "  [Code] "
              sSQL = sSQL & ", [Description] "
              sSQL = sSQL & ", [VehicleTypeID] "
              sSQL = sSQL & ", [LanguageID] "
              sSQL = sSQL & " ) "
              sSQL = sSQL & " VALUES "
              sSQL = sSQL & " ( "
              ' Text values pass through Str2SQL before going into the statement, while numeric
              ' IDs are appended directly.
              sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Code)
              sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
              ' The vehicle type's ID fills VehicleTypeID; the row's own ID column is not set by
              ' this statement.
              sSQL = sSQL & ", " & .ID
              ' LanguageID comes from the handler's current language, so one vehicle type can hold
              ' one row per language.
              sSQL = sSQL & ", " & typConnection.chlHandler.Language.CurrentLanguageID
              sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            ' On failure the returned text becomes a call to LogCriticalError with the method
            ' name, so the caller still gets a statement to execute.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetSQL_Insert_TMS_VehicleType_ML = sSQL

    End Function

    Public Shared Function GetSQL_Update_TMS_VehicleType_ML(ByVal typTMS_VehicleType As cls_TMS_VehicleType, ByVal typConnection As clsConnectionVars) As String

        'RETURNS SQL TO UPDATE TMS_VehicleType_ML RECORD BY ID
        Dim sSQL As String

        sSQL = ""

        Try
            'POPULATE TYPE
            With typTMS_VehicleType
              sSQL = " UPDATE [TMS_VehicleType_ML] "
              sSQL = sSQL & " SET "
              sSQL = sSQL & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
              sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
              ' VehicleTypeID is set to the same value the WHERE clause matches on, so it stays
              ' unchanged.
              sSQL = sSQL & ", [VehicleTypeID] = " & .ID
              sSQL = sSQL & " WHERE "
              sSQL = sSQL & " [VehicleTypeID] "
              sSQL = sSQL & " = "
              sSQL = sSQL & .ID
              ' The match is on both vehicle type and current language, so rows in other languages
              ' are left untouched.
              sSQL = sSQL & " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetSQL_Update_TMS_VehicleType_ML = sSQL

    End Function

    Public Shared Function GetSQL_Delete_TMS_VehicleType_ML(ByVal typTMS_VehicleType As cls_TMS_VehicleType, ByVal typConnection As clsConnectionVars) As String

        'RETURNS SQL TO DELETE TMS_VehicleType_ML RECORD BY ID
        Dim sSQL As String

        sSQL = ""

        Try
            sSQL = " DELETE [TMS_VehicleType_ML] "
            sSQL = sSQL & " WHERE "
            ' There is no language condition here, so the rows for every language of that vehicle
            ' type are deleted.
            sSQL = sSQL & " [VehicleTypeID] = " & typTMS_VehicleType.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetSQL_Delete_TMS_VehicleType_ML = sSQL

    End Function

    Public Shared Function GetSQL_TMS_VehicleType_ML(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        'RETURNS SQL DATASET WITH TMS_VehicleType_ML RECORDS
        Dim sSQL As String

        sSQL = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [Code] "
            sSQL = sSQL & ", [Description] "
            sSQL = sSQL & ", [VehicleTypeID] "
            sSQL = sSQL & ", [LanguageID] "
            sSQL = sSQL & " FROM [TMS_VehicleType_ML] "
            ' sCondition is appended verbatim and must carry its own leading space and keyword,
            ' e.g. " WHERE [VehicleTypeID] = 5"; an empty string selects every row.
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetSQL_TMS_VehicleType_ML = sSQL

    End Function

    Public Shared Function Update_TMS_VehicleType_ML(ByVal typTMS_VehicleType As cls_TMS_VehicleType, ByVal typConnection As clsConnectionVars) As Boolean

        'RETURNS UPDATE/INSERT SUCCESS
        Dim bResult As Boolean

        bResult = False

        Try
            'ADD OR UPDATE VEHICLE TYPE
            Dim sSQL As String = ""
            ' The existence check and both statement builders use the same current language ID, so
            ' they all refer to the same language row.
            If IsExist_TMS_VehicleType_ML(typTMS_VehicleType.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) = True Then

                sSQL = GetSQL_Update_TMS_VehicleType_ML(typTMS_VehicleType, typConnection)

            Else

                sSQL = GetSQL_Insert_TMS_VehicleType_ML(typTMS_VehicleType, typConnection)

            End If

            ' If the transaction fails, the connector's last error is reported and the function
            ' returns False.
            If typConnection.dbcConnector.ExecTransaction(sSQL) = True Then
                bResult = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)

        End Try


        Update_TMS_VehicleType_ML = bResult

    End Function

    Public Shared Function IsExist_TMS_VehicleType_ML(ByVal lVehicleTypeID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean

        'RETURNS EXISTENCE
        Dim bResult As Boolean

        bResult = False

        Try
            'DECLARE LOCAL VARIABLES
            Dim sSQL As String
            Dim dtsData As DataSet

            'GET CURRENT TMS_VehicleType_ML FROM DB
            sSQL = ""
            ' For example, type 12 and language 1 give a SELECT ending in WHERE [VehicleTypeID] =
            ' 12 AND [LanguageID] = 1.
            sSQL = GetSQL_TMS_VehicleType_ML(" WHERE [VehicleTypeID] = " & lVehicleTypeID & " AND [LanguageID] = " & iLanguageID, typConnection)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            'CHECK DATASET
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                ' A result of -1 is handled as an error and reported, 0 is taken to mean matching
                ' rows exist, and 1 to mean none were found; any other value leaves the result
                ' False.
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    bResult = False

                Case 0
                    bResult = True

                Case 1
                    bResult = False

                Case Else
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)

        End Try

        IsExist_TMS_VehicleType_ML = bResult

    End Function


End Class

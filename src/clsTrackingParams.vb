' Loads the tracking location and tracking status lookups from the TRACKING_LOCATION and
' TRACKING_STATUS parameter lists, and exposes their IDs and descriptions as read-only properties.
' The constructor calls Initialise with the connection and only then stores that connection, so
' Initialise works from its argument and never from the stored field. Initialise fills the
' location IDs once, and the location properties return those cached values. Each status ID and
' status description property queries clsParamVar again on every read and overwrites its field
' with the result. Exceptions and dataset errors are passed to the connection's error handler
' inside Try blocks.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports ManageParameters
Imports ICS_Security
Public Class clsTrackingParams

	''' <summary>
	''' Location IDs keyed by e_LocationReferenceType. Each stays 0 when Initialise finds no
	''' matching row, and the location properties return these values unchanged.
	''' </summary>
	Dim _lEnteredLocationID As Long
	Dim _lPickupLocationID As Long
	Dim _lDepotLocationID As Long
	Dim _lManifestLocationID As Long
    Dim _lDestinationLocationID As Long
    ''' <summary>
    ''' Status IDs filled by Initialise from TRACKING_STATUS. The matching properties replace each
    ''' one with a fresh clsParamVar.GetID result whenever they are read.
    ''' </summary>
    Dim _lPickupStatusID As Long
    Dim _lPickupInProgressStatusID As Long
    Dim _lProposedStatusID As Long
    Dim _lReadyStatusID As Long
    Dim _lNotifiedStatusID As Long
    Dim _lActiveStatusID As Long
    Dim _lPickedUpStatusID As Long
    Dim _lDeliveredStatusID As Long
    Dim _lCompletedStatusID As Long
    Dim _lConfirmedStatusID As Long
    Dim _lPodReqStatusID As Long
    Dim _lNotDeliveredStatusID As Long
    Dim _lScheduledStatusID As Long
    Dim _lUnableToPickupStatusID As Long
    Dim _lReturningStatusID As Long

    ''' <summary>
    ''' Status descriptions start empty, so a status with no row reads as an empty string until
    ''' Initialise or its property assigns it.
    ''' </summary>
    Dim _sPickupStatusDesc As String = ""
    Dim _sPickupInProgressStatusDesc As String = ""
    Dim _sProposedStatusDesc As String = ""
    Dim _sReadyStatusDesc As String = ""
    Dim _sNotifiedStatusDesc As String = ""
    Dim _sActiveStatusDesc As String = ""
    Dim _sPickedUpStatusDesc As String = ""
    Dim _sDeliveredStatusDesc As String = ""
    Dim _sCompletedStatusDesc As String = ""
    Dim _sConfirmedStatusDesc As String = ""
    Dim _sPodReqStatusDesc As String = ""
    Dim _sNotDeliveredStatusDesc As String = ""
    Dim _sScheduledStatusDesc As String = ""
    Dim _sUnableToPickupStatusDesc As String = ""
    Dim _sReturningStatusDesc As String = ""

    ''' <summary>
    ''' Stored by the constructor after Initialise returns. The status properties pass it to
    ''' clsParamVar, so they rely on an instance built through New.
    ''' </summary>
    Dim _typConnection As clsConnectionVars

    ''' <summary>
    ''' Shared by all instances and -1 until an Initialise call finishes with no dataset error.
    ''' After that it holds the handler's language ID as it stood at that moment.
    ''' </summary>
    Shared _lLastLanguageID As Long = -1


	''' <summary>
	''' Initialise catches its own exceptions, so _typConnection is normally assigned even when
	''' loading fails. This Catch only sees what escapes from Initialise or its handler.
	''' </summary>
	Public Sub New(ByVal typConnection As clsConnectionVars)
		Try

            Call Initialise(typConnection)

			_typConnection = typConnection

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub


	''' <summary>
	''' Public, so it can be called again to reload. A reload only overwrites the fields of rows it
	''' finds, so values from an earlier run survive for entries no longer listed. bOK stays True
	''' unless a DatasetIsEmpty check returns Error, and only then is the language ID recorded.
	''' </summary>
	Public Sub Initialise(ByVal typConnection As clsConnectionVars)
		Dim intCtr As Integer
		Dim dsLoc As DataSet
		Dim bOK As Boolean = True

		Try

            '***************************************************
            'Get list of constant items
            dsLoc = typConnection.prmParameters.GetParamDataset("TRACKING_LOCATION", True)

            ' DatasetIsEmpty gives a three-way result. Error reports the connector's exception and
            ' marks the load as failed. True (no rows) leaves the location IDs as they are without
            ' flagging failure. False walks every row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsLoc)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Exclamation)
                    bOK = False
                Case TrueFalseErrorType.True
                    'we have a problem
                Case TrueFalseErrorType.False
                    ' It's ok
                    For intCtr = 0 To dsLoc.Tables(0).Rows.Count - 1
                        With dsLoc.Tables(0).Rows(intCtr)

                            ' NumField1 holds the row's e_LocationReferenceType value and ID the
                            ' value kept. A row whose NumField1 matches no case is skipped, and
                            ' when two rows share a type the later row wins. A DBNull ID makes
                            ' CLng throw, which jumps to the outer Catch and abandons both the
                            ' remaining rows and the status load.
                            Select Case .Item("NumField1")
                                Case e_LocationReferenceType.Pickup
                                    _lPickupLocationID = CLng(.Item("ID"))
                                Case e_LocationReferenceType.Manifest
                                    _lManifestLocationID = CLng(.Item("ID"))
                                Case e_LocationReferenceType.Warehouse_Depot
                                    _lDepotLocationID = CLng(.Item("ID"))
                                Case e_LocationReferenceType.Destination
                                    _lDestinationLocationID = CLng(.Item("ID"))
                                Case e_LocationReferenceType.Entered
                                    _lEnteredLocationID = CLng(.Item("ID"))
                            End Select

                        End With
                    Next
            End Select
            '***************************************************   

            '***************************************************
            'Get list of constant items
            dsLoc = typConnection.prmParameters.GetParamDataset("TRACKING_STATUS", True)

            ' Checked separately from the location list, so a location error does not stop the
            ' statuses from loading. Either error on its own keeps the language ID from being
            ' updated.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsLoc)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Exclamation)
                    bOK = False
                Case TrueFalseErrorType.True
                    'we have a problem
                Case TrueFalseErrorType.False
                    ' It's ok
                    For intCtr = 0 To dsLoc.Tables(0).Rows.Count - 1
                        With dsLoc.Tables(0).Rows(intCtr)
                            ' Each status row supplies both its ID and its Description. ToString
                            ' turns a DBNull description into an empty string instead of throwing,
                            ' while a DBNull ID still throws in CLng.
                            Select Case .Item("NumField1")
                                Case e_TrackingStatus.Pickup
                                    _lPickupStatusID = CLng(.Item("ID"))
                                    _sPickupStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.PickupInProgress
                                    _lPickupInProgressStatusID = CLng(.Item("ID"))
                                    _sPickupInProgressStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.Proposed
                                    _lProposedStatusID = CLng(.Item("ID"))
                                    _sProposedStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.Ready
                                    _lReadyStatusID = CLng(.Item("ID"))
                                    _sReadyStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.Notified
                                    _lNotifiedStatusID = CLng(.Item("ID"))
                                    _sNotifiedStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.Active
                                    _lActiveStatusID = CLng(.Item("ID"))
                                    _sActiveStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.PickedUp
                                    _lPickedUpStatusID = CLng(.Item("ID"))
                                    _sPickedUpStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.Delivered
                                    _lDeliveredStatusID = CLng(.Item("ID"))
                                    _sDeliveredStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.Completed
                                    _lCompletedStatusID = CLng(.Item("ID"))
                                    _sCompletedStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.Confirmed
                                    _lConfirmedStatusID = CLng(.Item("ID"))
                                    _sConfirmedStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.POD_Required
                                    _lPodReqStatusID = CLng(.Item("ID"))
                                    _sPodReqStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.NotDelivered
                                    _lNotDeliveredStatusID = CLng(.Item("ID"))
                                    _sNotDeliveredStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.Scheduled
                                    _lScheduledStatusID = CLng(.Item("ID"))
                                    _sScheduledStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.UnableToPickup
                                    _lUnableToPickupStatusID = CLng(.Item("ID"))
                                    _sUnableToPickupStatusDesc = (.Item("Description")).ToString
                                Case e_TrackingStatus.Returning
                                    _lReturningStatusID = CLng(.Item("ID"))
                                    _sReturningStatusDesc = (.Item("Description")).ToString
                            End Select

                        End With
                    Next
            End Select
            '***************************************************   

            If bOK Then
                ' Recorded only after both lists loaded without an Error result. An empty list
                ' still counts as success here.
                _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
            End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

    ''' <summary>
    ''' The location properties make no further query, so they reflect the parameter table as it
    ''' stood at the last Initialise.
    ''' </summary>
    Public ReadOnly Property PickupLocationID() As Long
        Get
            Return _lPickupLocationID
        End Get
    End Property

    Public ReadOnly Property DepotLocationID() As Long
        Get
            Return _lDepotLocationID
        End Get
    End Property

    Public ReadOnly Property ManifestLocationID() As Long
        Get
            Return _lManifestLocationID
        End Get
    End Property

    Public ReadOnly Property DestinationLocationID() As Long
        Get
            Return _lDestinationLocationID
        End Get
    End Property

    Public ReadOnly Property EnteredLocationID() As Long
        Get
            Return _lEnteredLocationID
        End Get
    End Property


    ''' <summary>
    ''' Unlike the location properties, each status ID property calls clsParamVar.GetID on every
    ''' read, passing the status enum as the NumField1 key. It stores the answer in the field
    ''' Initialise filled, so the value from Initialise is replaced on first read.
    ''' </summary>
    Public ReadOnly Property PickupStatusID() As Long
        Get
            _lPickupStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.Pickup, ReturnTypes.NumField1)
            Return _lPickupStatusID
        End Get
    End Property

    Public ReadOnly Property PickupInProgressStatusID() As Long
        Get
            _lPickupInProgressStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.PickupInProgress, ReturnTypes.NumField1)
            Return _lPickupInProgressStatusID
        End Get
    End Property

    Public ReadOnly Property ProposedStatusID() As Long
        Get
            _lProposedStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.Proposed, ReturnTypes.NumField1)
            Return _lProposedStatusID
        End Get
    End Property

    Public ReadOnly Property ReadyStatusID() As Long
        Get
            _lReadyStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.Ready, ReturnTypes.NumField1)
            Return _lReadyStatusID
        End Get
    End Property

    Public ReadOnly Property NotifiedStatusID() As Long
        Get
            _lNotifiedStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.Notified, ReturnTypes.NumField1)
            Return _lNotifiedStatusID
        End Get
    End Property

    Public ReadOnly Property ActiveStatusID() As Long
        Get
            _lActiveStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.Active, ReturnTypes.NumField1)
            Return _lActiveStatusID
        End Get
    End Property

    Public ReadOnly Property PickedUpStatusID() As Long
        Get
            _lPickedUpStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.PickedUp, ReturnTypes.NumField1)
            Return _lPickedUpStatusID
        End Get
    End Property

    Public ReadOnly Property DeliveredStatusID() As Long
        Get
            _lDeliveredStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.Delivered, ReturnTypes.NumField1)
            Return _lDeliveredStatusID
        End Get
    End Property

    Public ReadOnly Property CompletedStatusID() As Long
        Get
            _lCompletedStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.Completed, ReturnTypes.NumField1)
            Return _lCompletedStatusID
        End Get
    End Property

    Public ReadOnly Property ConfirmedStatusID() As Long
        Get
            _lConfirmedStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.Confirmed, ReturnTypes.NumField1)
            Return _lConfirmedStatusID
        End Get
    End Property

    Public ReadOnly Property PODRequiredStatusID() As Long
        Get
            _lPodReqStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.POD_Required, ReturnTypes.NumField1)
            Return _lPodReqStatusID
        End Get
    End Property

    Public ReadOnly Property NotDeliveredStatusID() As Long
        Get
            _lNotDeliveredStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.NotDelivered, ReturnTypes.NumField1)
            Return _lNotDeliveredStatusID
        End Get
    End Property

    Public ReadOnly Property ScheduledStatusID() As Long
        Get
            _lScheduledStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.Scheduled, ReturnTypes.NumField1)
            Return _lScheduledStatusID
        End Get
    End Property

    Public ReadOnly Property UnableToPickupStatusID() As Long
        Get
            _lUnableToPickupStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.UnableToPickup, ReturnTypes.NumField1)
            Return _lUnableToPickupStatusID
        End Get
    End Property

    Public ReadOnly Property ReturningStatusID() As Long
        Get
            _lReturningStatusID = clsParamVar.GetID(_typConnection, "TRACKING_STATUS", e_TrackingStatus.Returning, ReturnTypes.NumField1)
            Return _lReturningStatusID
        End Get
    End Property

    ''' <summary>
    ''' Each description property fetches the matching TRACKING_STATUS entry through
    ''' clsParamVar.GetClass on every read and takes its Description, overwriting the value
    ''' Initialise stored. The argument order here puts the return type before the enum, the reverse
    ''' of GetID.
    ''' </summary>
    Public ReadOnly Property PickupStatusDesc() As String
        Get
            _sPickupStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.Pickup).Description
            Return _sPickupStatusDesc
        End Get
    End Property

    Public ReadOnly Property ProposedStatusDesc() As String
        Get
            _sProposedStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.Proposed).Description
            Return _sProposedStatusDesc
        End Get
    End Property

    Public ReadOnly Property ReadyStatusDesc() As String
        Get
            _sReadyStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.Ready).Description
            Return _sReadyStatusDesc
        End Get
    End Property

    Public ReadOnly Property NotifiedStatusDesc() As String
        Get
            _sNotifiedStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.Notified).Description
            Return _sNotifiedStatusDesc
        End Get
    End Property

    Public ReadOnly Property ActiveStatusDesc() As String
        Get
            _sActiveStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.Active).Description
            Return _sActiveStatusDesc
        End Get
    End Property

    Public ReadOnly Property PickedUpStatusDesc() As String
        Get
            _sPickedUpStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.PickedUp).Description
            Return _sPickedUpStatusDesc
        End Get
    End Property

    Public ReadOnly Property DeliveredStatusDesc() As String
        Get
            _sDeliveredStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.Delivered).Description
            Return _sDeliveredStatusDesc
        End Get
    End Property

    Public ReadOnly Property CompletedStatusDesc() As String
        Get
            _sCompletedStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.Completed).Description
            Return _sCompletedStatusDesc
        End Get
    End Property

    Public ReadOnly Property ConfirmedStatusDesc() As String
        Get
            _sConfirmedStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.Confirmed).Description
            Return _sConfirmedStatusDesc
        End Get
    End Property

    Public ReadOnly Property PodRequiredStatusDesc() As String
        Get
            _sPodReqStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.POD_Required).Description
            Return _sPodReqStatusDesc
        End Get
    End Property

    Public ReadOnly Property NotDeliveredStatusDesc() As String
        Get
            _sNotDeliveredStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.NotDelivered).Description
            Return _sNotDeliveredStatusDesc
        End Get
    End Property

    Public ReadOnly Property ScheduledStatusDesc() As String
        Get
            _sScheduledStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.Scheduled).Description
            Return _sScheduledStatusDesc
        End Get
    End Property

    Public ReadOnly Property UnableToPickupStatusDesc() As String
        Get
            _sUnableToPickupStatusDesc = clsParamVar.GetClass(_typConnection, "TRACKING_STATUS", ReturnTypes.NumField1, e_TrackingStatus.UnableToPickup).Description
            Return _sUnableToPickupStatusDesc
        End Get
    End Property

End Class

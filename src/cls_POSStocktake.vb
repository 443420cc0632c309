' Holds one stocktake's ID, snapshot number, status ID and status enum for data binding. Each
' settable property except Status raises PropertyChanged with its own name. Setting Status instead
' raises it for the three Can... flags computed from it, so bound controls read those flags again
' after each status change.
Option Explicit On

Imports DBConnector
Imports CentralHandlerLibrary
Imports Multilingual
Imports ICS_Security.ICS_Security
Imports System.ComponentModel

Public Class cls_POSStocktake
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _lID As Long
    Private _lStocktakeStatusID As Long
    ''' <summary>
    ''' Drives the three Can... flags. Nothing here links it to _lStocktakeStatusID, so setting one
    ''' does not update the other.
    ''' </summary>
    Private _eStatus As eStocktakeStatus
    Private _sSnapshotNo As String = ""

#Region "Properties"

    <Bindable(True)>
    Public Property ID() As Long
        Get
            Return _lID
        End Get
        Set(ByVal Value As Long)
            _lID = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ID"))
        End Set
    End Property

    <Bindable(True)>
    Public Property SnapshotNo As String
        Get
            Return _sSnapshotNo
        End Get
        Set(ByVal value As String)
            _sSnapshotNo = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SnapshotNo"))
        End Set
    End Property

    <Bindable(True)>
    Public Property StocktakeStatusID As Long
        Get
            Return _lStocktakeStatusID
        End Get
        Set(ByVal Value As Long)
            _lStocktakeStatusID = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StocktakeStatusID"))
        End Set
    End Property

    <Bindable(True)>
    Public ReadOnly Property CanPrintCountSheets As Boolean
        Get
            Return _eStatus = eStocktakeStatus.Generated
        End Get
    End Property
    ''' <summary>
    ''' Counting is allowed at both Generated and CountSheetPrinted, so count entry can start before
    ''' the sheets are printed.
    ''' </summary>
    <Bindable(True)>
    Public ReadOnly Property CanEnterCount As Boolean
        Get
            Return _eStatus = eStocktakeStatus.Generated Or _eStatus = eStocktakeStatus.CountSheetPrinted
        End Get
    End Property

    <Bindable(True)>
    Public ReadOnly Property CanUpdateStocktake As Boolean
        Get
            Return _eStatus = eStocktakeStatus.EntryCompleted
        End Get
    End Property

    ''' <summary>
    ''' The setter raises no event named Status, so a binding on Status itself is not told of the
    ''' change.
    ''' </summary>
    Public Property Status As eStocktakeStatus
        Get
            Return _eStatus
        End Get
        Set(value As eStocktakeStatus)
            _eStatus = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanPrintCountSheets"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanEnterCount"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanUpdateStocktake"))
        End Set
    End Property

#End Region

End Class

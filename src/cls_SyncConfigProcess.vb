' Models one process step attached to a sync configuration, recording which host runs it, in which
' run mode, in what sequence and which method to call. Fields flagged Sync:=True are the columns
' carried by the sync, while ID, the split method parts, MethodType, MethodObject and the display
' properties are flagged Sync:=False. FullMethodName holds a dotted "assembly.class.method" string
' that the read-only properties split apart, each returning an empty string unless the split
' yields exactly three parts.
Imports icsSync
Imports icsSync.cls_Sync

<Table("SyncConfigProcess", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_SyncConfigProcess
    Inherits cls_Sync

    <Field(Sync:=False)> Public ID As Long

    ''' <summary>
    ''' Links the step to its owning config through a GUID lookup on the SyncConfig table, with
    ''' UseParentFilter set.
    ''' </summary>
    <Field(Sync:=True, DependantClass:="DBStructure.cls_SyncConfig", GUIDLookup:=True, GUIDLookupTable:="SyncConfig", UseParentFilter:=True,
      IgnoreValidation:=True)>
    Public SyncConfigId As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SYNCCONFIG_PROCESS_HOST")>
    Public HostId As Long
    ' Setting the lookup table to "PARAM" because we are going to link the selection of Run Mode to the PARAM table. It will make the DB Maintenance grid load it that way
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SYNCCONFIG_RUN_MODES")>
    Public RunModeId As Long

    <Field(Sync:=True)> Public SequenceNo As Integer
    ''' <summary>
    ''' Stored in the MethodName column, unlike the MethodName property below, which returns only
    ''' the last segment.
    ''' </summary>
    <Field(Sync:=True, DBFieldName:="MethodName")> Public FullMethodName As String = ""
    ''' <summary>
    ''' Client is 1 and Server, numbered implicitly, is 2.
    ''' </summary>
    Public Enum SyncHost
        Client = 1
        Server
    End Enum

    Public Enum SyncRunMode
        PreSync = 1
        PostSync
    End Enum


    Public Class SyncConfigProcessParameter
        Public Name As String
        Public Data As New DataSet
    End Class

#Region "Properties not stored in DB"
    <Field(Sync:=False)> Public ReadOnly Property MethodAssemblyName As String
        Get
            Dim values As String()

            values = FullMethodName.Split(CChar("."))
            ' For "Asm.Cls.Run" this returns "Asm"; the default "" splits into one part and
            ' "A.B.C.D" into four, so both return an empty string.
            If Not values.Length = 3 Then
                Return String.Empty
            Else
                ' Class name always follows the assembly name
                Return values(0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins the first two parts, so "Asm.Cls.Run" gives "Asm.Cls".
    ''' </summary>
    <Field(Sync:=False)> Public ReadOnly Property MethodClassName As String
        Get
            Dim values As String()
            values = FullMethodName.Split(CChar("."))
            If Not values.Length = 3 Then
                Return String.Empty
            Else
                ' Class name always follows the assembly name
                Return String.Concat(values(0), ".", values(1))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the third part, "Run" for "Asm.Cls.Run".
    ''' </summary>
    <Field(Sync:=False)> Public ReadOnly Property MethodName As String
        Get
            Dim values As String()
            values = FullMethodName.Split(CChar("."))
            If Not values.Length = 3 Then
                Return String.Empty
            Else
                ' Class name always follows the assembly name
                Return values(2)
            End If
        End Get
    End Property

    <Field(Sync:=False)> Public Property MethodType() As Type
    <Field(Sync:=False)> Public Property MethodObject() As Object

#End Region

    <Field(Sync:=True)> Public LastUpdated As DateTime

#Region "Properties Display not Stored or Sync"

    ''' <summary>
    ''' Backing fields for display values; these setters only store the value and call no change
    ''' handler.
    ''' </summary>
    Private _RunModeDescription As String
    Private _RunMode As SyncRunMode
    Private _HostDescription As String
    Private _Host As SyncHost

    <Field(Sync:=False)> Public Property RunModeDescription() As String
        Get
            Return _RunModeDescription
        End Get
        Set(value As String)
            _RunModeDescription = value
        End Set
    End Property

    <Field(Sync:=False)> Public Property RunMode() As SyncRunMode
        Get
            Return _RunMode
        End Get
        Set(value As SyncRunMode)
            _RunMode = value
        End Set
    End Property

    <Field(Sync:=False)> Public Property HostDescription() As String
        Get
            Return _HostDescription
        End Get
        Set(value As String)
            _HostDescription = value
        End Set
    End Property

    <Field(Sync:=False)> Public Property Host() As SyncHost
        Get
            Return _Host
        End Get
        Set(value As SyncHost)
            _Host = value
        End Set
    End Property
#End Region

End Class

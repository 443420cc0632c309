' Holds one named attribute value for a POS control, with sync metadata for the POSAttribute
' table. Save decides between insert and update. A record without an ID first looks for an
' existing row with the same ReferenceID, ReferenceTypeID and AttributeName, so re-saving does not
' duplicate that combination. Delete touches the database only for records that already have an
' ID.
Imports icsSync

<cls_Sync.Table("POSAttribute", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_POSAttribute
    Inherits cls_POSAttributeBase


#Region "Properties-Private"

    ''' <summary>
    ''' The sync attribute points ReferenceID's lookup at the ReferenceTypeID field.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, LookUpFieldName:="ReferenceTypeID")>
    Public ReferenceID As Long
    <cls_Sync.Field(Sync:=True)>
    Public AttributeName As String
    <cls_Sync.Field(Sync:=True)>
    Public AttributeValue As String
    ''' <summary>
    ''' Changed is excluded from sync.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public Changed As Boolean
    <cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date

#End Region

    Public Sub New()

        Me.AttributeName = ""
        Me.AttributeValue = ""
        Changed = False

    End Sub

#Region "Properties-Public"

    ''' <summary>
    ''' Shadows the base property only to attach sync metadata. It resolves values against the PARAM
    ''' lookup table, matching its ID field and referencing NumField2. Storage stays in the base
    ''' class.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM",
        DependantClass:="Param.POS_ATTRIBUTE_REFERENCE",
        LookupTableName:="Param.POS_ATTRIBUTE_REFERENCE",
        LookupTableFieldName:="ID",
        LookupReferenceTableFieldName:="NumField2")>
    Public Overloads Property ReferenceTypeID() As Long
        Get
            Return MyBase.ReferenceTypeID
        End Get
        Set(ByVal value As Long)
            MyBase.ReferenceTypeID = value
        End Set
    End Property

#End Region

    Friend Sub Save(ByVal typConnection As clsConnectionVars)
        Try

            ' make sure we reuse an ID by loading it and storing the id for the record we're going to write
            ' fails quietly if it doesnt exist.
            If ID = 0 Then

                Dim existingPOSAttribute As cls_POSAttribute

                existingPOSAttribute = clsPOSAttribute.GetPOSAttribute(" WHERE ReferenceID = " & ReferenceID & " AND ReferenceTypeID = " & ReferenceTypeID & " AND AttributeName = " & typConnection.dbcConnector.Str2SQL(AttributeName),
                                                                   typConnection)

                If existingPOSAttribute Is Nothing OrElse existingPOSAttribute.ID = 0 Then
                    clsPOSAttribute.InsertPOSAttribute(Me, typConnection)
                Else
                    ' update the ID field on the sellectedrecord and then update
                    ID = existingPOSAttribute.ID

                    clsPOSAttribute.UpdatePOSAttribute(Me, typConnection)
                End If
            Else
                clsPOSAttribute.UpdatePOSAttribute(Me, typConnection)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
             System.Reflection.MethodInfo.GetCurrentMethod.Name, _
             typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        End Try
    End Sub
    Friend Sub Delete(ByVal typConnection As clsConnectionVars)
        Try
            ' Do not call the DELETE function if the user has not saved this Attribute yet
            If ID > 0 Then
                clsPOSAttribute.DeletePOSAttribute(Me, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
              System.Reflection.MethodInfo.GetCurrentMethod.Name, _
              typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Attribute usable on classes and structures that records a table name. The parameterless
    ''' constructor leaves Name unset.
    ''' </summary>
    <System.AttributeUsage(System.AttributeTargets.Class Or
System.AttributeTargets.Struct)>
    Public Class Table
        Inherits Attribute
        Public Name As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal tablename)
            Name = tablename
        End Sub
    End Class

End Class

' Keeps a list of cls_POSAttribute name/value records for a derived object, keyed by
' ReferenceTypeID and the object's ID. GetAttributes loads the stored list through the connection,
' GetAttributesFromNewObject seeds missing entries from an object's layout properties, and the
' UpdateAttribute overloads change single values. New or altered entries get Changed set, which
' Save uses to pick what to write, while Delete removes every entry in the list. ReferenceTypeID
' should be set before entries are created, since each new entry copies it.
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports ManageParameters
Imports icsSync

Public MustInherit Class cls_POSAttributeBase
    Inherits cls_Sync

    <cls_Sync.Field(Sync:=False)> Public Property ID As Long
    <cls_Sync.Field(Sync:=False)> Public Property typConnection As clsConnectionVars
    ''' <summary>
    ''' Copied into each attribute created in this class; GetAttributes fills it from the
    ''' connection's reference classes.
    ''' </summary>
    Public ReferenceTypeID As Long
    <cls_Sync.Field(Sync:=False)> Public Property AttributeList As List(Of cls_POSAttribute)

    Public Sub New()
        MyBase.New()
        AttributeList = New List(Of cls_POSAttribute)
    End Sub

    Public Sub New(typConnection As clsConnectionVars)
        MyBase.New()
        AttributeList = New List(Of cls_POSAttribute)
        _typConnection = typConnection
    End Sub

    Private Function GetAttributes() As List(Of cls_POSAttribute)

        Try

            Dim lstAttributes As List(Of Attribute) = Attribute.GetCustomAttributes(Me.GetType).ToList
            ' Takes the first class-level attribute named Table whose type is not from icsSync, so
            ' the derived class's cls_POSAttribute.Table is used; its Name picks the reference
            ' class.
            Dim typTable As cls_POSAttribute.Table = lstAttributes.Where(Function(f) f.TypeId.Name = "Table" AndAlso Not (f.TypeId.FullName.Contains("icsSync"))).FirstOrDefault
            If typConnection IsNot Nothing Then
                ' Looks up the table name by code among the POS_ATTRIBUTE_REFERENCE classes and
                ' keeps that entry's ID.
                ReferenceTypeID = clsParamVar.GetClass(Me.typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.Code, typTable.Name, False).ID
                ' Replaces the list with the stored rows for this object; with ReferenceTypeID 4
                ' and ID 17 the clause reads "WHERE ReferenceTypeID = 4 AND ReferenceID = 17".
                Me.AttributeList = clsPOSAttribute.GetPOSAttributes(sSearchClause:="WHERE ReferenceTypeID = " & Me.ReferenceTypeID & " AND ReferenceID = " & Me.ID, typConnection:=Me.typConnection)
            End If

        Catch ex As Exception
            Me.typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing

    End Function

    Public Function GetAttributesFromNewObject(objPOSObject As Object)

        Try

            ' Only properties with these ten names are captured.
            Dim lsbols As New List(Of String) From {"Width", "Height", "Top", "Left", "BackColor", "BorderStyle", "Font", "Text", "TextAlign", "MultiLine"}
            Dim bols As List(Of PropertyInfo) = objPOSObject.GetType().GetProperties().ToList()
            For Each prop As PropertyInfo In bols.Where(Function(f) lsbols.Contains(f.Name))

                ' An entry that already has this name is left as it is, so repeated calls never
                ' overwrite loaded or edited values.
                Dim Attribute As cls_POSAttribute = AttributeList.Where(Function(f) f.AttributeName = prop.Name).FirstOrDefault
                If Attribute Is Nothing Then
                    Attribute = New cls_POSAttribute() With {.ReferenceTypeID = Me.ReferenceTypeID}
                    ' A failure on one property drops only that entry, and the loop moves on to
                    ' the next property.
                    Try

                        If prop.GetValue(objPOSObject) IsNot Nothing Then

                            ' Enums are stored as numbers, colours by name and fonts as
                            ' name|size|style, so Arial 12pt bold gives "Arial|12|1"; other types,
                            ' such as Boolean, keep the new entry's initial value.
                            Select Case prop.PropertyType
                                Case GetType(Int32) : Attribute.AttributeValue = prop.GetValue(objPOSObject).ToString
                                Case GetType(String) : Attribute.AttributeValue = prop.GetValue(objPOSObject).ToString
                                Case GetType(BorderStyle) : Attribute.AttributeValue = Val(prop.GetValue(objPOSObject)).ToString
                                Case GetType(ContentAlignment) : Attribute.AttributeValue = Val(prop.GetValue(objPOSObject)).ToString
                                Case GetType(Color) : Attribute.AttributeValue = CType(prop.GetValue(objPOSObject), Color).Name
                                Case GetType(Font)
                                    Dim sFont As Font = CType(prop.GetValue(objPOSObject), Font)
                                    Attribute.AttributeValue = sFont.Name.ToString & "|" & sFont.SizeInPoints.ToString & "|" & Val(sFont.Style)
                            End Select

                        End If
                        ' Name and Changed are set even when the value was Nothing, so such
                        ' entries are still added and saved.
                        Attribute.AttributeName = prop.Name
                        Attribute.Changed = True

                        Me.AttributeList.Add(Attribute)

                    Catch ex As Exception

                    End Try

                End If
            Next

        Catch ex As Exception
            Me.typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
    Public Function Save()
        ' Only flagged entries are written. An entry whose ReferenceID is still 0 takes this
        ' object's ID, so call Save after ID is assigned.
        For Each Attribute As cls_POSAttribute In Me.AttributeList.Where(Function(f) f.Changed)
            If Attribute.ReferenceID = 0 Then Attribute.ReferenceID = Me.ID
            Attribute.Save(typConnection:=Me.typConnection)
        Next

    End Function
    Public Function Delete()

        ' Deletes every entry, whatever its Changed flag.
        For Each Attribute As cls_POSAttribute In Me.AttributeList
            Attribute.Delete(typConnection:=Me.typConnection)
        Next

    End Function

    Public Function UpdateAttribute(Name As String, Value As String, ReferenceID As Long)

        Try

            ' Matches the first entry with exactly this name; ReferenceID is used only when a new
            ' entry is created.
            Dim objAttribute As cls_POSAttribute = Me.AttributeList.ToList.Where(Function(f) f.AttributeName = Name).FirstOrDefault
            If objAttribute Is Nothing Then
                Dim ReportAttribute As New cls_POSAttribute With {.AttributeName = Name, .AttributeValue = Value, .ReferenceID = ReferenceID, .ReferenceTypeID = Me.ReferenceTypeID, .Changed = True}
                Me.AttributeList.Add(ReportAttribute)
            Else
                ' An equal value does not set Changed.
                If objAttribute.AttributeValue <> Value Then
                    objAttribute.AttributeValue = Value
                    objAttribute.Changed = True
                End If
            End If

        Catch ex As Exception
            Me.typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    Public Function UpdateAttribute(Name As String, Value As System.Drawing.Font, ReferenceID As Long)

        Try

            ' Uses the same font encoding as GetAttributesFromNewObject so the comparison below
            ' matches stored values.
            Dim sTextFont As String = Value.Name.ToString & "|" & Value.SizeInPoints.ToString & "|" & Val(Value.Style)
            Dim objAttribute As cls_POSAttribute = Me.AttributeList.ToList.Where(Function(f) f.AttributeName = Name).FirstOrDefault
            If objAttribute Is Nothing Then
                Dim ReportAttribute As New cls_POSAttribute With {.AttributeName = Name, .AttributeValue = sTextFont, .ReferenceID = ReferenceID, .ReferenceTypeID = Me.ReferenceTypeID, .Changed = True}
                Me.AttributeList.Add(ReportAttribute)
            Else
                If objAttribute.AttributeValue <> sTextFont Then
                    objAttribute.AttributeValue = sTextFont
                    objAttribute.Changed = True
                End If
            End If

        Catch ex As Exception
            Me.typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
End Class

Option Strict On
Imports ICS_Enums

Public Class cls_ClientPreferencesGroup
    Inherits clsDefaultValueVar

    ''' <summary>
    ''' Creates an instance of the cls_ClientPreferencesGroup class
    ''' </summary>
    ''' <param name="typConnection">The connection variable which holds the connection string to use</param>
    Sub New(ByVal typConnection As clsConnectionVars, ByVal sClientPreferencesGroupName As String)
        ' The group name, e.g. clsClientPreferencesName.Consignment.GroupName, selects which
        ' group's default values the base class loads.
        MyBase.New(typConnection, sClientPreferencesGroupName)
    End Sub


End Class

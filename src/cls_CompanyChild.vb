' Holds one child company's connection settings, GL location and email address, with audit fields
' and _Orig copies of the connection and GL fields. _Children nests further cls_CompanyChild
' records, and Clone copies the whole tree.
Imports System.Reflection

Public Class cls_CompanyChild

    Public ID                               As Long
        Public CompanyCode                      As String = ""
        Public IPAddress                        As String = ""
        Public PortNumber                       As Integer
        Public DatabaseName                     As String = ""
        Public UserName                         As String = ""
        Public Password                         As String = ""
        Public GLLocationID                     As Long
        Public EmailAddress                     As String = ""

        Public EnteredByID                      As Long
        Public DateEntered                      As DateTime
        Public LastUpdatedByID                  As Long
        Public LastUpdated                      As DateTime

        Public _OrigIPAddress                   As String = ""
        Public _OrigPortNo                      As Integer
        Public _OrigDatabaseName                As String = ""
        Public _OrigUserName                    As String = ""
        Public _OrigPassword                    As String = ""
        Public _OrigGLLocationID                As Long

        Public _Children                        As New List(Of cls_CompanyChild)

    ''' <summary>
    ''' MemberwiseClone alone would leave the copy sharing the original's _Children list. So a new
    ''' list is built from it, and each element is swapped for its own Clone, recursing down the
    ''' tree. The loop reads the original's count, which equals the copy's.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_CompanyChild
        Clone = New cls_CompanyChild
        Try
            Clone = MemberwiseClone()
            With Clone
                ._Children = New List(Of cls_CompanyChild)(._Children)
                For i = 0 To _Children.Count - 1
                    ._Children(i) = ._Children(i).Clone(typConnection)
                Next
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class

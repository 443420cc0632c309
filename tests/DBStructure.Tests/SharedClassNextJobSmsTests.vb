''' <summary>
''' The shared classes: the manifest line's SMS status set once a next-job text message is sent.
''' </summary>
Public Class SharedClassNextJobSmsTests

    <Fact>
    Public Sub ASentNextJobSmsMarksItsConsignmentsLineOnTheManifest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' MANIFEST_SMS_STATUS is read by its Value.
        Dim lSentID As Long = clsParamVar.GetID(typConnection, "MANIFEST_SMS_STATUS", EnumManifestSmsStatus.ManifestNextJobSent)
        ' Manifest 9 carries consignments 21 and 22; 22 is the next job, whose log CreateNextJobSMSLog writes this way.
        Dim lLineIDs As New List(Of Long)
        For Each lConsignmentID As Long In {21, 22}
            Assert.True(clsManifestLine.InsertTMS_ManifestLine(New cls_TMS_ManifestLine With {.ManifestID = 9, .ConsignmentID = lConsignmentID, .ManifestType = e_ManifestType.Delivery}, typConnection))
            lLineIDs.Add(typConnection.dbcConnector.Identity())
        Next
        Assert.True(clsSMSLog.CreateSMSLog(EnumEmailAndExportType.Consignment_NextJob_Alert, 22, typConnection, 9))
        Dim lLogID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [SMSLog]").Rows(0)(0))

        Call New clsSendSMS_MessageMedia().PostProcess(True, lLogID, Nothing, "", typConnection)

        Dim tblLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID], [SMSStatusID] FROM [TMS_ManifestLine] ORDER BY [ID]")
        Assert.Equal({lLineIDs(0), 0L, lLineIDs(1), lSentID}, {CLng(tblLines.Rows(0)(0)), CLng(tblLines.Rows(0)(1)), CLng(tblLines.Rows(1)(0)), CLng(tblLines.Rows(1)(1))})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class

''' <summary>What the drivers' devices queue for the office, filed on the stand-in database: consignment photos.</summary>
Public Class TransportDeviceTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub DevicePhotosAreFiledInThePhotoFolderOnceEach()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sParent As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "TransportDeviceTests-" & Guid.NewGuid().ToString("N"))).FullName
        Dim sFolder As String = Path.Combine(sParent, "Photos")
        Add(typConnection, "INSERT INTO [DirectoryConfig] ([DirectoryTypeID], [DirectoryPath]) SELECT [ID], @p0 FROM [Param] WHERE [Param] = 'DIRECTORY_TYPE' AND [Code] = 'CONSIGNMENT_PHOTO'", sFolder)
        Dim abJpeg As Byte()
        Using bmpPhoto As New System.Drawing.Bitmap(4, 3), stmPhoto As New MemoryStream
            bmpPhoto.Save(stmPhoto, System.Drawing.Imaging.ImageFormat.Jpeg)
            abJpeg = stmPhoto.ToArray()
        End Using
        ' Device user 7 queued a delivery photo of consignment 31, and one whose name points outside the folder; the first is
        ' sent again after it was filed.
        Dim sQueue As String = "INSERT INTO [PDA_ConsignmentPhotoQueue] ([PDAUID], [ConsignmentID], [EventTypeID], [FileName], [Latitude], [Longitude], [LastUpdated], [LastUserID], [FileContent]) VALUES (@p0, 31, 2, @p1, -32.9, 151.7, GETDATE(), 7, @p2)"
        Add(typConnection, sQueue, "P-1", "CN31-1", abJpeg)
        Add(typConnection, sQueue, "P-2", "..\CN31-2", abJpeg)
        Dim lUserID As Long = typConnection.chlHandler.UserID

        Call New clsConsignmentPhotos().ProcessPDAConsignmentPhotoQueue(typConnection)
        Add(typConnection, sQueue, "P-1", "CN31-1", abJpeg)
        Call New clsConsignmentPhotos().ProcessPDAConsignmentPhotoQueue(typConnection)

        ' The class joins the folder and the name with a backslash, as on Windows; Mono's image writer keeps it in the
        ' name, so on Linux the photo stands beside the folder under that name.
        Dim sPhoto As String = sFolder & "\CN31-1.jpeg"
        Assert.Contains(sPhoto, Directory.GetFiles(sFolder).Concat(Directory.GetFiles(sParent)))
        Dim typPhoto As cls_TMS_ConsignmentPhotos = Assert.Single(clsConsignmentPhotos.GetConsignmentPhotos(" WHERE [ConsignmentID] = 31", typConnection))
        Assert.Equal(2, typPhoto.EventTypeID)
        Assert.Equal(7L, typPhoto.LastUserID)
        Assert.Equal(sPhoto, typPhoto.FileName)
        ' The photo named outside the folder stays queued; the handler's user is its own again.
        Assert.Equal("P-2", CStr(typConnection.dbcConnector.GetDataTable("SELECT [PDAUID] FROM [PDA_ConsignmentPhotoQueue]").Rows.Cast(Of DataRow).Single()(0)))
        Assert.Equal(lUserID, typConnection.chlHandler.UserID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sParent, True)
    End Sub

    <Fact>
    Public Sub UnreadablePhotoIsReportedAndLeftQueuedWithTheHandlersUserRestored()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "TransportDeviceTests-" & Guid.NewGuid().ToString("N"))).FullName
        Add(typConnection, "INSERT INTO [DirectoryConfig] ([DirectoryTypeID], [DirectoryPath]) SELECT [ID], @p0 FROM [Param] WHERE [Param] = 'DIRECTORY_TYPE' AND [Code] = 'CONSIGNMENT_PHOTO'", sFolder)
        ' Device user 7 queued a photo whose bytes are no image.
        Add(typConnection, "INSERT INTO [PDA_ConsignmentPhotoQueue] ([PDAUID], [ConsignmentID], [EventTypeID], [FileName], [Latitude], [Longitude], [LastUpdated], [LastUserID], [FileContent]) VALUES ('P-1', 31, 2, 'CN31-1', -32.9, 151.7, GETDATE(), 7, @p0)", New Byte() {1, 2, 3})
        Dim lUserID As Long = typConnection.chlHandler.UserID

        Call New clsConsignmentPhotos().ProcessPDAConsignmentPhotoQueue(typConnection)

        Assert.NotEqual("", typConnection.chlHandler.GetMessageHistory())
        ' Its transaction is rolled back, so nothing later joins it, and the handler's user is its own again.
        Assert.False(typConnection.dbcConnector.IsInTransaction())
        Assert.Equal(lUserID, typConnection.chlHandler.UserID)
        Assert.Equal("P-1", CStr(typConnection.dbcConnector.GetDataTable("SELECT [PDAUID] FROM [PDA_ConsignmentPhotoQueue]").Rows.Cast(Of DataRow).Single()(0)))
        Directory.Delete(sFolder, True)
    End Sub

End Class

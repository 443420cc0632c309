' Exercises the data transfer job's zip and unzip steps, the quoted-printable and UU-encoded mail
' decoders, and the printed-flag update on purchase credits. Each test opens its own connection
' through TestDatabase.Connect and uses its own new temporary folders, so tests share no files.
' Several tests end by checking that the connection's message handler recorded nothing, which
' catches a step that returned a result but still reported a problem.
Imports DBConnector

''' <summary>
''' DBStructure's own classes: the data transfer job's zip and mail-decoding
''' steps, and the purchase credit's printed flags on a fresh stand-in database.
''' </summary>
Public Class OwnTypesTests

    ''' <summary>
    ''' The folder name ends in a GUID in N format (32 hex digits, no dashes), so repeated or
    ''' parallel runs always get distinct folders.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    <Fact>
    Public Sub ZipStepPacksTheMatchingFilesAndUnzipStepUnpacksThem()
        Dim typConnection = TestDatabase.Connect()
        Dim sSource As String = NewFolder(), sArchive As String = NewFolder(), sTarget As String = NewFolder()
        File.WriteAllText(Path.Combine(sSource, "a.csv"), "1,2")
        File.WriteAllText(Path.Combine(sSource, "b.csv"), "3,4")
        File.WriteAllText(Path.Combine(sSource, "c.txt"), "skip")

        ' SourceFile is a wildcard pattern: only a.csv and b.csv match *.csv, so c.txt has to stay
        ' out of out.zip.
        Dim typZip As New cls_DT_Action With {.SourceDirectory = sSource, .SourceFile = "*.csv", .TargetDirectory = sArchive, .TargetFile = "out.zip"}
        Assert.True(clsDTZIP.Zip(typConnection, typZip))
        ' No TargetFile is set here; Unzip picks the archive by the *.zip pattern and extracts
        ' into sTarget.
        Dim typUnzip As New cls_DT_Action With {.SourceDirectory = sArchive, .SourceFile = "*.zip", .TargetDirectory = sTarget}
        Assert.True(clsDTZIP.Unzip(typConnection, typUnzip))

        ' Sorting the names makes the check independent of the order Directory.GetFiles returns
        ' them in, and exactly two names prove that c.txt was skipped.
        Assert.Equal({"a.csv", "b.csv"}, Directory.GetFiles(sTarget).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s).ToArray)
        Assert.Equal("3,4", File.ReadAllText(Path.Combine(sTarget, "b.csv")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ZipStepWithoutAnArchiveNameDoesNothing()
        Dim typConnection = TestDatabase.Connect()
        Dim sSource As String = NewFolder(), sArchive As String = NewFolder()
        File.WriteAllText(Path.Combine(sSource, "a.csv"), "1,2")
        ' A TargetFile of a single space counts as no archive name, so Zip returns False and
        ' writes nothing, even with no SourceFile pattern given.
        Assert.False(clsDTZIP.Zip(typConnection, New cls_DT_Action With {.SourceDirectory = sSource, .TargetDirectory = sArchive, .TargetFile = " "}))
        Assert.Empty(Directory.GetFiles(sArchive))
    End Sub

    <Fact>
    Public Sub QuotedPrintableDecodesEscapesAndSoftLineBreaks()
        Dim typConnection = TestDatabase.Connect()
        ' =C3=A9 is two escaped bytes read together as é, =3D becomes a literal equals sign, + is
        ' kept as is, and an = at a line end before CRLF is a soft break that joins st and ays.
        Assert.Equal("café = 1+1 stays", clsDTEmail_QuotedPrintable.Decode(typConnection, ("caf=C3=A9 =3D 1+1 st=" & vbCrLf & "ays").ToCharArray))
        ' An = not followed by two hex digits is copied through unchanged rather than making the
        ' decode fail.
        Assert.Equal("a=zz", clsDTEmail_QuotedPrintable.Decode(typConnection, "a=zz".ToCharArray))
    End Sub

    <Fact>
    Public Sub UUEncodedAttachmentIsWrittenUnderItsOwnName()
        Dim typConnection = TestDatabase.Connect()
        Dim sFolder As String = NewFolder()
        ' The text is a begin line with mode 644 and the file name, one encoded data line, the `
        ' line that ends the data, and end, with lines split by LF alone.
        Dim sText As String = "begin 644 hi.txt" & vbLf & "#:&D*" & vbLf & "`" & vbLf & "end" & vbLf
        Dim sFile As String = clsDTEmail_UUEncode.Decode(typConnection, sText.ToCharArray, sFolder)
        Assert.Equal(Path.Combine(sFolder, "hi.txt"), sFile)
        Assert.Equal(New Byte() {&H68, &H69, &HA}, File.ReadAllBytes(sFile))
        ' Text without a begin line gives an empty string as the result instead of a file path.
        Assert.Equal("", clsDTEmail_UUEncode.Decode(typConnection, "no attachment here".ToCharArray, sFolder))
    End Sub

    <Fact>
    Public Sub PrintingAPurchaseCreditDocumentSetsItsPrintedFlag()
        Dim typConnection = TestDatabase.Connect()
        ' Raw SQL sets up the row, so only UpdatePrintedFlag and GetPurchaseCredit are under test;
        ' Identity then gives the key that this insert created.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseCredit] ([CreditNo], [Charged], [ChargedID], [Reference]) VALUES ('PC100', 1, 42, 'Damaged')"))
        Dim lCreditID As Long = typConnection.dbcConnector.Identity

        Assert.True(clsPurchaseCredit.UpdatePrintedFlag(lCreditID, "PickingSlipPrinted", typConnection))

        Dim typCredit As cls_PurchaseCredit = clsPurchaseCredit.GetPurchaseCredit(lCreditID, typConnection)
        Assert.Equal("PC100", typCredit.CreditNo)
        ' The stored Charged value 1 has to read back as ePurchaseCreditCharged.Customer.
        Assert.Equal(ePurchaseCreditCharged.Customer, typCredit.Charged)
        Assert.Equal(42L, typCredit.ChargedID)
        Assert.Equal(YesNoType.Yes, typCredit.PickingSlipPrinted)
        ' Only the named flag changes; RequestPrinted still reads No.
        Assert.Equal(YesNoType.No, typCredit.RequestPrinted)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APrintedFlagOutsideTheThreeDocumentsIsRefused()
        Dim typConnection = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseCredit] ([CreditNo]) VALUES ('PC101')"))
        Dim lCreditID As Long = typConnection.dbcConnector.Identity
        ' CreditNo is a real column but not a printed flag, so the update is refused and the
        ' credit number is left as it was.
        Assert.False(clsPurchaseCredit.UpdatePrintedFlag(lCreditID, "CreditNo", typConnection))
        Assert.Equal("PC101", clsPurchaseCredit.GetPurchaseCredit(lCreditID, typConnection).CreditNo)
    End Sub

    <Fact>
    Public Sub AMissingPurchaseCreditReadsAsEmpty()
        Dim typConnection = TestDatabase.Connect()
        ' No row has ID 7, so the read returns an empty credit whose ID is 0 rather than failing,
        ' and no message is logged.
        Assert.Equal(0L, clsPurchaseCredit.GetPurchaseCredit(7, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class

Imports Xunit
Imports GSDControl

Public Class FixedAnswerTests
    <Fact>
    Public Sub FixedAnswersAndNotImplementedCalls()
        Dim ac = TestDb.Fresh()
        Dim card As New DataCarrierIdView(GDevice.GDeclaration.EChipType.Keycard, "4711")
        Assert.Equal("63", ac.GetDTACatalogId("1"))
        Assert.Equal(GAccessControl.EncodingModeEnum.EncodingModeSingleCard, ac.EncodingMode())
        Assert.True(ac.AllowOnCardCompatibility())
        Assert.Equal(236, ac.Features)
        Assert.Equal(GAccessControl.AccessControlTypeEnum.Ski370, ac.AccessControlType)
        ' Each of the six calls is expected to fail in the same way, with Value False and the text
        ' Not Implemented, for the arguments given here, including Nothing as the permission to
        ' cancel. GetPermissions is checked through its RequestStatus.
        For Each answer In {ac.GetPermissions("RES1", "1-4711").RequestStatus, ac.BlockPermissions("RES1", New GPermissionCollection, Now, Now, ""), ac.UnblockPermission("RES1", card, "5_03_1"),
                            ac.CancelPermission("RES1", Nothing), ac.CancelPermissionById("RES1", card, "5_03_1", Now), ac.RevokePermission("5_03_1", "")}
            Assert.False(answer.Value)
            Assert.Equal("Not Implemented", answer.ErrorMessage)
        Next
        ' These members answer without a status object: a zero pending count, Nothing for
        ' counters, the None status for barcode permissions and True from ConnectDB.
        Assert.Equal(0, ac.CountPendingPermissions("RES1"))
        Assert.Null(ac.GetCounters("RES1", CounterTypeEnum.None))
        Assert.Equal(CreateBarcodePermissionsStatusEnum.CreateBarcodePermissionsStatusNone, ac.AddBarcodePermissions(New GDevice.GRequest, "5"))
        Assert.True(ac.ConnectDB())
    End Sub
End Class

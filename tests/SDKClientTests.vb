Imports System.IO
Imports System.Runtime.Serialization
Imports XPressEntrySDKServiceInterface

Public Class SDKClientTests
    <Fact>
    Public Sub TheServiceCallbacksRaiseTheSDKUsersEventsWithTheSameLists()
        ' The client is only built here. The callbacks are called directly, so the test needs no
        ' running service.
        Dim client As New XPressEntrySDKServiceInterface.XPressEntrySDKServiceInterface("localhost", "user", "password", "tests")
        Dim lstActivities As New List(Of ActivityData) From {New BadgeActivityData()}
        Dim lstChanged As New List(Of BaseData) From {New UserData()}
        Dim lstDeleted As New List(Of BaseData) From {New BadgeData()}
        Dim lstRaised As New List(Of Object)
        AddHandler client.ActivityCreated, Sub(lst) lstRaised.Add(lst)
        AddHandler client.DataObjectsChanged, Sub(lst) lstRaised.Add(lst)
        AddHandler client.DataObjectsDeleted, Sub(lst) lstRaised.Add(lst)

        ' Each callback raises its own event in the order called, passing on the same list
        ' instance rather than a copy, as Assert.Same checks.
        client.SDKActivitiesCreated(lstActivities)
        client.DataObjectsChangedCallBack(lstChanged)
        client.DataObjectsDeletedCallBack(lstDeleted)

        Assert.Equal(3, lstRaised.Count)
        Assert.Same(lstActivities, lstRaised(0))
        Assert.Same(lstChanged, lstRaised(1))
        Assert.Same(lstDeleted, lstRaised(2))
    End Sub

    <Fact>
    Public Sub TheServiceContractOffersBothDeletes()
        ' The WCF contract description is read from IXPressEntrySDK's attributes, so both deletes
        ' must be declared as service operations.
        Dim lstNames = ServiceModel.Description.ContractDescription.GetContract(GetType(IXPressEntrySDK)).Operations.Select(Function(op) op.Name).ToList()
        Assert.Contains("DeleteDataObject", lstNames)
        Assert.Contains("DeleteDataObjectByExternalID", lstNames)
    End Sub

    <Fact>
    Public Sub RecordsCrossTheWireAsBaseDataAndComeBackAsTheirOwnTypes()
        Dim user As New UserData With {.id = 5, .first_name = "John", .last_name = "Doe", .active = True, .start_date = #2026-03-01#}
        Dim badge As New BadgeData With {.id = 7, .badge_no = "0042", .user_id = 5, .invalid = "no"}
        ' The serializer is typed for List(Of BaseData), so the derived records must be known to
        ' it for them to come back as UserData and BadgeData.
        Dim ser As New DataContractSerializer(GetType(List(Of BaseData)))
        Dim ms As New MemoryStream()

        ser.WriteObject(ms, New List(Of BaseData) From {user, badge})
        ' The stream must be rewound before it is read.
        ms.Position = 0
        Dim lst = CType(ser.ReadObject(ms), List(Of BaseData))

        Dim userBack = Assert.IsType(Of UserData)(lst(0))
        Assert.Equal({"5", "John", "Doe", "True"}, {CStr(userBack.id), userBack.first_name, userBack.last_name, CStr(userBack.active)})
        ' The date and boolean fields survive the round trip as well as the strings.
        Assert.Equal(#2026-03-01#, userBack.start_date)
        Dim badgeBack = Assert.IsType(Of BadgeData)(lst(1))
        Assert.Equal({"7", "0042", "5", "no"}, {CStr(badgeBack.id), badgeBack.badge_no, CStr(badgeBack.user_id), badgeBack.invalid})
    End Sub
End Class

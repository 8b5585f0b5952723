''' <summary>
''' The notifier's BriroRio calls, as MainWindow and OrderPopupWindow make them, against the stand-in.
''' </summary>
Public Class BriroRioServiceTests
    ''' <summary>
    ''' Only Id, Username and Status are set, the fields these tests give the action services; the
    ''' row's integer id becomes the string Id.
    ''' </summary>
    Private Shared Function OrderOf(orderId As Integer, user As ServiceUserLogin, status As String) As OrderNotification
        Return New OrderNotification() With {.Id = orderId.ToString(), .Username = user.Username, .Status = status}
    End Function

    ''' <summary>
    ''' An owner of one company with an order in each status, saved as the only active user.
    ''' </summary>
    Private Shared Async Function OwnerWithOrdersAsync(ParamArray statuses As String()) As Task(Of (Login As ServiceUserLogin, OrderIds As List(Of Integer)))
        ' The surname is empty, and CompanyAsync approves the link by default, so this user owns
        ' the company.
        Dim owner = Await UserAsync("Ана", "")
        Dim companyId = Await CompanyAsync(owner.Id, "Пица")
        Dim orderIds As New List(Of Integer)()
        For Each status In statuses
            ' InsertAsync returns each row's new id, so OrderIds lines up with statuses by
            ' position.
            orderIds.Add(Await InsertAsync("brirorio_orders", New With {.company_id = companyId, .status = status}))
        Next
        ' The store then holds only this user, whom the action tests treat as active unless
        ' IsActive is set to False.
        UseStandIn(owner.Login)
        Return (owner.Login, orderIds)
    End Function

    <Fact>
    Public Async Function LoginOfAnOwnerGivesItsCompanyAndDisplayName() As Task
        Dim owner = Await UserAsync("Ана", "Петрова")
        Await CompanyAsync(owner.Id, "Пица Место")
        ' No users are passed: login needs only the saved settings, not the user store.
        UseStandIn()

        Dim result = Await BrirorioLoginService.ValidateAsync(owner.Login.Username, "pw")

        ' The service's ErrorMessage is the assertion message, so a failure shows its reason.
        Assert.True(result.IsSuccess, result.ErrorMessage)
        ' The display name joins name and surname with a space.
        Assert.Equal((owner.Login.Username, "Пица Место", "Ана Петрова"), (result.Username, result.CompanyName, result.UserDisplayName))
    End Function

    <Fact>
    Public Async Function LoginRefusesBlankFieldsWrongPasswordAndUsersWithoutAnApprovedOwnerLink() As Task
        Dim owner = Await UserAsync("Ана", "")
        Await CompanyAsync(owner.Id, "Пица")
        Dim employee = Await UserAsync("Марко", "")
        ' This user's link is saved with user_ok 0, so no approved owner link exists.
        Await CompanyAsync(employee.Id, "Пица", approved:=False)
        UseStandIn()

        ' A password of a single space counts as blank.
        Assert.Equal("Внесете корисничко име и лозинка.", (Await BrirorioLoginService.ValidateAsync(owner.Login.Username, " ")).ErrorMessage)
        Assert.Equal("Погрешно корисничко име или лозинка.", (Await BrirorioLoginService.ValidateAsync(owner.Login.Username, "wrong")).ErrorMessage)
        ' The password is right, so only the unapproved link refuses this user.
        Assert.Equal("Корисникот нема одобрен owner-пристап до фирма.", (Await BrirorioLoginService.ValidateAsync(employee.Login.Username, "pw")).ErrorMessage)
    End Function

    <Fact>
    Public Async Function AcceptMovesANewOrderToPreparing() As Task
        Dim owner = Await OwnerWithOrdersAsync("new")
        Dim orderId = owner.OrderIds(0)

        ' Accepting a "new" order gives the same step as MainWindow's NextStatus, "preparing".
        Dim result = Await BrirorioOrderActionService.AcceptAsync(OrderOf(orderId, owner.Login, "new"))

        Assert.True(result.IsSuccess, result.Message)
        ' IsAlreadyAccepted is False because the status really changed.
        Assert.Equal(("preparing", False), (result.NewStatus, result.IsAlreadyAccepted))
        Assert.Equal("preparing", Await OrderColumnAsync(orderId, "status"))
    End Function

    <Fact>
    Public Async Function RejectNeedsAReasonAndStoresIt() As Task
        Dim owner = Await OwnerWithOrdersAsync("new")
        Dim orderId = owner.OrderIds(0)

        ' A reason of spaces only is refused and leaves the row as it was.
        Assert.False((Await BrirorioOrderActionService.RejectAsync(OrderOf(orderId, owner.Login, "new"), "  ")).IsSuccess)
        Assert.Equal("new", Await OrderColumnAsync(orderId, "status"))
        Dim result = Await BrirorioOrderActionService.RejectAsync(OrderOf(orderId, owner.Login, "new"), "Нема состојки")

        Assert.True(result.IsSuccess, result.Message)
        Assert.Equal("rejected", Await OrderColumnAsync(orderId, "status"))
        Assert.Equal("Нема состојки", Await OrderColumnAsync(orderId, "rejection_reason"))
    End Function

    <Fact>
    Public Async Function StatusStepsFollowTheRulesAndARepeatIsAlreadyDone() As Task
        Dim owner = Await OwnerWithOrdersAsync("new", "preparing")
        Dim fresh = owner.OrderIds(0)
        Dim preparing = owner.OrderIds(1)

        ' From "new" straight to "delivered" skips steps and is refused; the row stays "new".
        Dim skipped = Await BrirorioOrderActionService.ChangeStatusAsync(OrderOf(fresh, owner.Login, "new"), "delivered")
        ' Asking for the status the order already has succeeds, flagged IsAlreadyAccepted, without
        ' a change.
        Dim repeated = Await BrirorioOrderActionService.ChangeStatusAsync(OrderOf(preparing, owner.Login, "preparing"), "preparing")
        Dim advanced = Await BrirorioOrderActionService.ChangeStatusAsync(OrderOf(preparing, owner.Login, "preparing"), "delivery")

        Assert.False(skipped.IsSuccess)
        Assert.Equal("new", Await OrderColumnAsync(fresh, "status"))
        Assert.True(repeated.IsSuccess AndAlso repeated.IsAlreadyAccepted, repeated.Message)
        Assert.True(advanced.IsSuccess, advanced.Message)
        Assert.Equal("delivery", Await OrderColumnAsync(preparing, "status"))
    End Function

    <Fact>
    Public Async Function ActionsNeedAnActiveUserWhoOwnsTheOrdersCompany() As Task
        Dim owner = Await UserAsync("Ана", "")
        Dim stranger = Await UserAsync("Марко", "")
        ' The stranger owns this company, so the owner has no link to its order.
        Dim foreignCompany = Await CompanyAsync(stranger.Id, "Туѓа")
        Dim ownCompany = Await CompanyAsync(owner.Id, "Своја")
        Dim foreignOrder = Await InsertAsync("brirorio_orders", New With {.company_id = foreignCompany, .status = "new"})
        Dim ownOrder = Await InsertAsync("brirorio_orders", New With {.company_id = ownCompany, .status = "new"})
        UseStandIn(owner.Login)

        ' Refused because the order's company is not one the owner owns.
        Dim refused = Await BrirorioOrderActionService.AcceptAsync(OrderOf(foreignOrder, owner.Login, "new"))
        ' The store is saved again with the owner inactive; the same order object is reused.
        owner.Login.IsActive = False
        UseStandIn(owner.Login)
        ' The owner's own order is refused as well, since no active user now matches the order's
        ' Username.
        Dim inactive = Await BrirorioOrderActionService.AcceptAsync(OrderOf(ownOrder, owner.Login, "new"))

        Assert.Equal("Корисникот нема owner-пристап до ресторанот на оваа нарачка.", refused.Message)
        Assert.Equal("Нема активен BriroRio корисник за оваа нарачка.", inactive.Message)
        ' Neither refusal changed its row.
        Assert.Equal("new", Await OrderColumnAsync(foreignOrder, "status"))
        Assert.Equal("new", Await OrderColumnAsync(ownOrder, "status"))
    End Function

    <Fact>
    Public Async Function PointsBalanceSumsTheOwnedCompaniesAndFailsToNothing() As Task
        Dim owner = Await UserAsync("Ана", "")
        Dim stranger = Await UserAsync("Марко", "")
        ' Balances of 100.5 and 20 on two owned companies, 7 on an unapproved link and 1000 on the
        ' stranger's company: only 100.5 + 20 = 120.5 may be counted.
        For Each account In {(Await CompanyAsync(owner.Id, "А"), 100.5D), (Await CompanyAsync(owner.Id, "Б"), 20D),
                             (Await CompanyAsync(owner.Id, "В", approved:=False), 7D), (Await CompanyAsync(stranger.Id, "Г"), 1000D)}
            Await InsertAsync("company_point_accounts", New With {.company_id = account.Item1, .balance = account.Item2})
        Next
        UseStandIn()

        Assert.Equal(120.5D, (Await CompanyPointsBalanceService.GetBalanceAsync(owner.Login)).Value)
        ' The culture is restored in Finally, so later tests in the process keep it.
        Dim culture = Globalization.CultureInfo.CurrentCulture
        Try
            ' Macedonian writes decimals with a comma; the server's "100.50" still means 100.5.
            Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("mk-MK")
            Assert.Equal(120.5D, (Await CompanyPointsBalanceService.GetBalanceAsync(owner.Login)).Value)
        Finally
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
        ' A wrong password gives Nothing rather than an exception.
        Assert.Null(Await CompanyPointsBalanceService.GetBalanceAsync(New ServiceUserLogin() With {.Username = owner.Login.Username, .Password = "wrong"}))
    End Function

    <Fact>
    Public Async Function CompanyBehindAThousandNewerOnesStillCountsForLoginPointsAndActions() As Task
        Dim owner = Await OwnerWithOrdersAsync("new")
        ' The order row's company_id yields the owner's company id.
        Dim companyId = CInt(Await OrderColumnAsync(owner.OrderIds(0), "company_id"))
        Await InsertAsync("company_point_accounts", New With {.company_id = companyId, .balance = 30D})
        ' A thousand companies with accounts are added after the owner's; the balance must still
        ' be exactly 30, so none of their balances of 1 is counted and the owner's company is not
        ' lost.
        For index = 1 To 1000
            Dim other = Await InsertAsync("companies", New With {.guid = Guid.NewGuid().ToString(), .short_name = "Друга"})
            Await InsertAsync("company_point_accounts", New With {.company_id = other, .balance = 1D})
        Next

        Assert.Equal("Пица", (Await BrirorioLoginService.ValidateAsync(owner.Login.Username, "pw")).CompanyName)
        Assert.Equal(30D, (Await CompanyPointsBalanceService.GetBalanceAsync(owner.Login)).Value)
        Dim result = Await BrirorioOrderActionService.AcceptAsync(OrderOf(owner.OrderIds(0), owner.Login, "new"))
        Assert.True(result.IsSuccess, result.Message)
    End Function
End Class

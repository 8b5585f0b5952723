''' <summary>
''' Translates fixed user-interface texts into one of three languages through a single shared,
''' read-only table in which each row holds one text and each column holds one language. The table
''' is built once when the class is first used and is never changed afterwards, so Translate keeps
''' no state between calls. A caller passes whatever text a control currently shows, and Translate
''' looks it up in every column, not just one source language. That way a text already shown in one
''' language can be switched straight into another, and the caller never needs to keep the original
''' wording.
''' </summary>
Public NotInheritable Class BriroRioTextTranslation
	''' <summary>
	''' The private constructor, together with NotInheritable, means the class can never be
	''' instantiated or derived from, so callers only ever reach it through its shared members.
	''' </summary>
	Private Sub New()
	End Sub

	''' <summary>
	''' Each row is one fixed notifier text; the column index is the LanguageX value: Macedonian,
	''' Albanian, English.
	''' </summary>
	Private Shared ReadOnly Rows As String()() = {
		New String() {"Нова BriroRio нарачка", "Porosi e re BriroRio", "New BriroRio order"},
		New String() {"Нова нарачка – автоматски прифатена", "Porosi e re – e pranuar automatikisht", "New order – accepted automatically"},
		New String() {"BriroRio нарачка", "Porosi BriroRio", "BriroRio order"},
		New String() {"Автоматски прифатена", "E pranuar automatikisht", "Accepted automatically"},
		New String() {"Нова – потребна реакција", "E re – kërkohet veprim", "New – action needed"},
		New String() {"Се подготвува", "Në përgatitje", "Preparing"},
		New String() {"Во достава", "Në dorëzim", "Out for delivery"},
		New String() {"Подготвена", "E gatshme", "Ready"},
		New String() {"Испорачана", "E dorëzuar", "Delivered"},
		New String() {"Одбиена", "E refuzuar", "Rejected"},
		New String() {"Внесете причина за откажување.", "Shkruani arsyen e anulimit.", "Enter a reason for cancelling."},
		New String() {"Откажи", "Anulo", "Cancel"},
		New String() {"Прифати", "Prano", "Accept"},
		New String() {"Видено", "E pashë", "Seen"},
		New String() {"Затвори", "Mbyll", "Close"},
		New String() {"Се прифаќа...", "Duke pranuar...", "Accepting..."},
		New String() {"Обиди се повторно", "Provo përsëri", "Try again"},
		New String() {"Нарачката се подготвува", "Porosia po përgatitet", "The order is being prepared"},
		New String() {"Потврди откажи", "Konfirmo anulimin", "Confirm cancel"},
		New String() {"Се откажува...", "Duke anuluar...", "Cancelling..."},
		New String() {"Нарачката е откажана", "Porosia u anulua", "The order was cancelled"},
		New String() {"Откажана", "E anuluar", "Cancelled"},
		New String() {"Поставки за печатач", "Cilësimet e printerit", "Printer Settings"},
		New String() {"ПОСТАВКИ ЗА ПЕЧАТАЧ", "CILËSIMET E PRINTERIT", "PRINTER SETTINGS"},
		New String() {"Термален печатач", "Printer termik", "Thermal printer"},
		New String() {"Освежи", "Rifresko", "Refresh"},
		New String() {"Зачувај", "Ruaj", "Save"},
		New String() {"Нема инсталирани или достапни printer-и во Windows.", "Nuk ka printera të instaluar ose të disponueshëm në Windows.", "No printers are installed or available in Windows."},
		New String() {"Претходно избраниот printer не е достапен. Изберете друг printer.", "Printeri i zgjedhur më parë nuk është i disponueshëm. Zgjidhni një printer tjetër.", "The previously selected printer is not available. Choose another printer."},
		New String() {"Изберете достапен printer пред зачувување.", "Zgjidhni një printer të disponueshëm para ruajtjes.", "Choose an available printer before saving."},
		New String() {"Најава", "Hyrja", "Login"},
		New String() {"Корисничко име", "Emri i përdoruesit", "Username"},
		New String() {"Лозинка", "Fjalëkalimi", "Password"},
		New String() {"Најави се", "Hyr", "Sign in"},
		New String() {"Печатач", "Printeri", "Printer"},
		New String() {"Одјави се", "Dil", "Log out"},
		New String() {"Поени:", "Pikë:", "Points:"},
		New String() {"Следен статус", "Statusi i radhës", "Next status"},
		New String() {"Причина за одбивање:", "Arsyeja e refuzimit:", "Reason for rejecting:"},
		New String() {"Одбиј", "Refuzo", "Reject"},
		New String() {"Печати", "Printo", "Print"},
		New String() {"Ставки", "Artikujt", "Items"},
		New String() {"Адреса", "Adresa", "Address"},
		New String() {"Телефон", "Telefoni", "Phone"},
		New String() {"Време", "Koha", "Time"},
		New String() {"Нарачките се синхронизираат...", "Porositë po sinkronizohen...", "Orders are synchronizing..."},
		New String() {"Нарачките не можат да се освежат.", "Porositë nuk mund të rifreskohen.", "The orders could not be refreshed."},
		New String() {"Нарачката е испратена на печатење.", "Porosia u dërgua për printim.", "The order was sent to the printer."},
		New String() {"Известувачот продолжува да работи во позадина.", "Njoftuesi vazhdon të punojë në sfond.", "The notifier keeps running in the background."},
		New String() {"Внесете корисничко име и лозинка.", "Shkruani emrin e përdoruesit dhe fjalëkalimin.", "Enter a username and password."},
		New String() {"Погрешно корисничко име или лозинка.", "Emri i përdoruesit ose fjalëkalimi është i gabuar.", "Wrong username or password."},
		New String() {"BriroRio не врати податоци за корисникот.", "BriroRio nuk ktheu të dhëna për përdoruesin.", "BriroRio returned no user data."},
		New String() {"BriroRio не врати валиден корисник.", "BriroRio nuk ktheu përdorues të vlefshëm.", "BriroRio returned no valid user."},
		New String() {"Корисникот нема одобрен owner-пристап до фирма.", "Përdoruesi nuk ka qasje të miratuar si pronar në asnjë firmë.", "The user has no approved owner access to a company."},
		New String() {"Нарачката не е избрана.", "Porosia nuk është zgjedhur.", "No order is selected."},
		New String() {"Неподдржан статус на нарачка.", "Status porosie i pambështetur.", "Unsupported order status."},
		New String() {"Vnesi razlog za otkazuvanje.", "Shkruani arsyen e refuzimit.", "Enter a reason for the rejection."},
		New String() {"Нарачката нема валиден број.", "Porosia nuk ka numër të vlefshëm.", "The order has no valid number."},
		New String() {"Нема активен BriroRio корисник за оваа нарачка.", "Nuk ka përdorues aktiv BriroRio për këtë porosi.", "There is no active BriroRio user for this order."},
		New String() {"Нарачката моментално ја обработува друг корисник. Обиди се повторно.", "Porosia po përpunohet nga një përdorues tjetër. Provo përsëri.", "Another user is processing this order right now. Try again."},
		New String() {"BriroRio најавата повеќе не е валидна.", "Hyrja në BriroRio nuk është më e vlefshme.", "The BriroRio login is no longer valid."},
		New String() {"Не може да се провери нарачката.", "Porosia nuk mund të verifikohet.", "The order could not be checked."},
		New String() {"Нарачката не е пронајдена.", "Porosia nuk u gjet.", "The order was not found."},
		New String() {"Корисникот нема owner-пристап до ресторанот на оваа нарачка.", "Përdoruesi nuk ka qasje si pronar në restorantin e kësaj porosie.", "The user has no owner access to this order's restaurant."},
		New String() {"Нарачката веќе го има избраниот статус.", "Porosia e ka tashmë statusin e zgjedhur.", "The order already has the selected status."},
		New String() {"BriroRio не ја прифати промената на статусот.", "BriroRio nuk e pranoi ndryshimin e statusit.", "BriroRio did not accept the status change."},
		New String() {"Промената не беше потврдена од серверот. Освежи ја листата и обиди се повторно.", "Serveri nuk e konfirmoi ndryshimin. Rifresko listën dhe provo përsëri.", "The server did not confirm the change. Refresh the list and try again."},
		New String() {"Статусот на нарачката е успешно променет.", "Statusi i porosisë u ndryshua me sukses.", "The order status was changed."},
		New String() {"Windows сервисот сè уште не создал листа на нарачки.", "Shërbimi i Windows ende nuk ka krijuar listën e porosive.", "The Windows service has not created an order feed yet."},
		New String() {"Листата на нарачки е застарена. Windows сервисот или врската со BriroRio не работи.", "Lista e porosive është e vjetër. Shërbimi i Windows ose lidhja me BriroRio nuk punon.", "The order feed is stale. The Windows service or the BriroRio connection is offline."},
		New String() {"Листата на нарачки е празна или неважечка.", "Lista e porosive është bosh ose e pavlefshme.", "The order feed is empty or invalid."},
		New String() {"Листата на нарачки припаѓа на друга група корисници.", "Lista e porosive i përket një grupi tjetër përdoruesish.", "The order feed belongs to a different configured user set."}
	}

	''' <summary>
	''' A text found in any column of the table comes back in the asked language's column, so
	''' switching back works too; any other text comes back unchanged.
	''' </summary>
	Public Shared Function Translate(ByVal text As String, ByVal language As LanguageX) As String
		' Rows are scanned from the top on every call, and the first row with any column equal to
		' the text wins, so if the same wording were ever in two rows, only the earlier row could
		' be returned. Matching uses default string equality, which is exact and case-sensitive.
		' For that reason "Printer Settings" and "PRINTER SETTINGS" are separate rows, and
		' "Accepting..." only matches with exactly three dots and no extra spaces. Adding a row
		' costs one more step in this linear scan for every lookup.
		Dim row = Rows.FirstOrDefault(Function(columns) columns.Contains(text))
		' When no row matches, the input comes back untouched, so texts built at run time, such as
		' a label with a number appended, stay as they are. A null text matches no column either
		' and comes back as null.
		If row Is Nothing Then Return text
		' The enum's numeric value is used directly as the column index, so it must be 0, 1 or 2,
		' because every row has exactly three entries, and any other value throws
		' IndexOutOfRangeException. For example, "Ready" is found in the row {"Подготвена", "E
		' gatshme", "Ready"}, and index 1 returns "E gatshme". Passing "E gatshme" with index 2
		' returns "Ready", which is how a switch back to the other language works.
		Return row(CInt(language))
	End Function
End Class

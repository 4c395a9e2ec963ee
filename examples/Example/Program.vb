' A short example of the library: a staff session that takes Pay-With-Cash payments on the Staging endpoint, or on
' the service that LOYALTY_API_BASE_URI names.
' Usage: dotnet run --project examples/Example -- EMAIL PASSWORD AMOUNT [AMOUNT ...]
Module Program

    Function Main(ByVal args As String()) As Integer
        Try
            ' Fewer than three arguments is a usage error; the ArgumentException is caught below,
            ' its message is printed and 1 is returned.
            If args.Length < 3 Then
                Throw New ArgumentException("Usage: Example EMAIL PASSWORD AMOUNT [AMOUNT ...]")
            End If

            ' Each run gets a new random DeviceUid, set before the session is opened.
            Dim api As New LoyaltyApiStaging With {.DeviceUid = Guid.NewGuid()}
            api.OpenSession(args(0), args(1))
            Console.WriteLine("Session open: store multiplier " & api.StoreMultiplier & ", store balance " & api.StoreBalance)

            For Each strAmount As String In args.Skip(2)
                ' Each amount is parsed with the invariant culture, so 12.50 reads the same on any
                ' machine; text that is not a number throws FormatException, which the catch below
                ' reports.
                ShowTransaction(api.BeginPayWithCash(Decimal.Parse(strAmount, Globalization.CultureInfo.InvariantCulture)))
            Next

            Dim lstToday As List(Of Transaction) = api.GetTransactions(Filter.Today())
            Console.WriteLine("Today's transactions: " & lstToday.Count)
            lstToday.ForEach(AddressOf ShowTransaction)
            Console.WriteLine("Status of transaction " & lstToday(0).TransactionID & ": " & api.GetTransactionStaus(lstToday(0)).ToString())

            api.UpdateStoreBalance()
            Console.WriteLine("Store balance now: " & api.StoreBalance)
            api.CloseSession()
            Return 0
        Catch ex As Exception When TypeOf ex Is LoyaltyException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException
            Console.Error.WriteLine("Error: " & ex.Message)
            Return 1
        End Try
    End Function

    Private Sub ShowTransaction(ByVal tTransaction As Transaction)
        ' With a DateTime, zzz prints the offset of this machine's time zone, for example +02:00.
        Console.WriteLine(String.Format("  Transaction {0}: {1}, {2}, {3:yyyy-MM-dd HH:mm:ss zzz}", tTransaction.TransactionID,
                                        tTransaction.TransactionType, tTransaction.TransactionStatus, tTransaction.TransactionTimestamp))
    End Sub

End Module

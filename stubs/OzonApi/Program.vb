' Stand-in for the OZON seller API and the exchange-rate service: console entry.
' Usage: mono bin/OzonApi.exe [data.json] [port]   (defaults: stubs/OzonApi/data.json, 5080)
Namespace OzonApi
	Public Module Program
		Public Sub Main(args As String())
			Dim dataFile As String = If(args.Length > 0, args(0), "stubs/OzonApi/data.json")
			Dim port As Integer = If(args.Length > 1, CInt(args(1)), 5080)
			Dim s As Server = Server.Start(dataFile, port)
			Console.WriteLine("OzonApi stand-in listening on " & s.Url & "/ (data: " & IO.Path.GetFullPath(dataFile) & ")")
			Threading.Thread.Sleep(Threading.Timeout.Infinite)
		End Sub
	End Module
End Namespace

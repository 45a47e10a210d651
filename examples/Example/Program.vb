Module Program

	Sub Main()
		Dim xPorts As New dbPacket("Ports")

		Common.LoadSettings("GlobalHook Example")
		Console.WriteLine("Machine file: " & Common.gMachineFile)
		Console.WriteLine("User file: " & Common.gUserFile)

		Common.SaveSetting("User\Window\Left", 120)
		Common.SaveSetting("Machine\Port", 8080)
		Console.WriteLine("User\Window\Left = " & Common.GetSetting("User\Window\Left"))
		Console.WriteLine("Machine\Port = " & Common.GetSetting("Machine\Port", "none"))

		xPorts.Value("Com1") = "9600"
		Common.MergeSettings("Machine", xPorts)
		Console.WriteLine("Machine\Ports = " & Common.GetSettingPacket("Machine\Ports").OuterXml)

		Console.WriteLine("GetGuid = " & Common.GetGuid())
		Console.WriteLine("Proper = " & Common.Proper("hello WORLD-wide. again"))
		Console.WriteLine("DigitsOnly = " & Common.DigitsOnly("Call (555) 123-4567", True))
		Console.WriteLine("WordsOnly = " & Common.WordsOnly("one, two  three"))
		Console.WriteLine("NiceDateTime = " & Common.NiceDateTime(Now.AddDays(-1)))
		Console.WriteLine("EncodeHash = " & Common.EncodeHash("secret"))
	End Sub

End Module

' Runs the built check_regkey.exe the way Nagios runs a plugin: under Mono as a child
' process, reading its standard output and exit code. Each run gets a HOME of its own in
' which Mono's registry keeps HKEY_CURRENT_USER\Software\Test as a values.xml file.
Public Class CheckRegkeyTests

	Private Const TestKey As String = "key=HKEY_CURRENT_USER\Software\Test"

	Private Shared Function Run(values As String, ParamArray args As String()) As (Output As String, ExitCode As Integer)
		Dim home = Directory.CreateTempSubdirectory().FullName
		Dim keyFolder = Path.Combine(home, ".mono", "registry", "CurrentUser", "software", "test")
		Directory.CreateDirectory(keyFolder)
		File.WriteAllText(Path.Combine(keyFolder, "values.xml"), "<values>" & values & "</values>")
		' The tests are built into tests/bin/<configuration>/net10.0, the plugin into src/bin/<configuration>/net48.
		Dim configuration = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
		Dim exe = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src", "bin", configuration, "net48", "check_regkey.exe")
		Dim start As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True}
		start.ArgumentList.Add(Path.GetFullPath(exe))
		For Each arg In args
			start.ArgumentList.Add(arg)
		Next
		start.Environment("HOME") = home
		Try
			Using plugin = Process.Start(start)
				Dim output = plugin.StandardOutput.ReadToEnd()
				plugin.WaitForExit()
				Return (output, plugin.ExitCode)
			End Using
		Finally
			Directory.Delete(home, True)
		End Try
	End Function

	Private Const Values As String = "<value name=""Name"" type=""string"">Hello</value>" &
		"<value name=""Count"" type=""int"">42</value>" &
		"<value name=""Folder"" type=""expand"">%HOME%/data</value>"

	<Fact>
	Public Sub ReadsStringDwordAndExpandableValues()
		Dim result = Run(Values, TestKey, "subkey=Name")
		Assert.Equal(0, result.ExitCode)
		Assert.Equal("OK: Hello", result.Output.Trim())
		result = Run(Values, TestKey, "subkey=Count")
		Assert.Equal(0, result.ExitCode)
		Assert.Equal("OK: 42", result.Output.Trim())
		result = Run(Values, TestKey, "subkey=Folder")
		Assert.Equal(0, result.ExitCode)
		Assert.Matches("^OK: /.+/data$", result.Output.Trim())
	End Sub

	<Fact>
	Public Sub MissingValueIsUnknown()
		Dim result = Run(Values, TestKey, "subkey=Nothing")
		Assert.Equal(3, result.ExitCode)
		Assert.Equal("UNKNOWN: Registry key HKEY_CURRENT_USER\Software\Test\Nothing does not exist.", result.Output.Trim())
	End Sub

	<Fact>
	Public Sub MissingSubkeyShowsUsage()
		Dim result = Run(Values, TestKey)
		Assert.Equal(3, result.ExitCode)
		Assert.Contains("key=<regkey> subkey=<subkey>", result.Output)
		Assert.DoesNotContain("OK:", result.Output)
	End Sub

	<Fact>
	Public Sub HelpUsageAndVersionShowTheirTexts()
		Dim help = Run(Values, "help")
		Assert.Equal(3, help.ExitCode)
		Assert.Contains("Monitors Windows Registry values", help.Output)
		Dim usage = Run(Values, "usage")
		Assert.Equal(3, usage.ExitCode)
		Assert.Contains("key=<regkey> subkey=<subkey>", usage.Output)
		Dim version = Run(Values, "version")
		Assert.Equal(3, version.ExitCode)
		Assert.Contains("check_regkey x64 - 1.3 x64", version.Output)
		Assert.DoesNotContain("Monitors", version.Output)
	End Sub

	<Fact>
	Public Sub DebugPrintsDetailsBeforeTheResult()
		Dim result = Run(Values, "debug", TestKey, "subkey=Name")
		Assert.Equal(0, result.ExitCode)
		Dim lines = result.Output.Split(vbLf).Select(Function(line) line.Trim()).Where(Function(line) line <> "").ToArray()
		Assert.Equal({"Key: HKEY_CURRENT_USER\Software\Test", "Subkey: Name", "Timeout: 15",
			"HKEY_CURRENT_USER\Software\Test\Name => Hello", "OK: Hello"}, lines)
	End Sub

	<Fact>
	Public Sub WatchdogEndsASlowRead()
		' Loading this many values takes Mono clearly longer than a second. Mono's shutdown waits
		' about 40 s on the interrupted read after the line is printed, so the run is given that time.
		Dim many = String.Concat(Enumerable.Range(0, 500000).Select(Function(i) $"<value name=""V{i}"" type=""string"">x</value>"))
		Dim result = Run(many, TestKey, "subkey=V1", "timeout=1")
		Assert.Equal(3, result.ExitCode)
		Assert.Equal("UNKNOWN: Plugin terminated. Timeout achieve (1 sec)", result.Output.Trim())
	End Sub

	<Fact>
	Public Sub MalformedArgumentIsInternalError()
		Dim result = Run(Values, "key", "subkey=Name")
		Assert.Equal(3, result.ExitCode)
		Assert.StartsWith("UNKNOWN: Internal Plugin Error. ", result.Output.Trim())
	End Sub

End Class

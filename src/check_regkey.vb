Imports System.Timers
Imports Microsoft.Win32
Imports System

Module check_regkey

	'// const settings
	Private Const AUTHOR As String = "Sample Software GmbH, Germany"
	Private Const EMAIL As String = "development@vendor.example"
	Private Const PROGRAMNAME As String = "check_regkey x64"
	Private Const VERSION As String = "1.3 x64"

	'// Nagios return codes
	Private Const OK As Integer = 0
	Private Const WARNING As Integer = 1
	Private Const CRITICAL As Integer = 2
	Private Const UNKNOWN As Integer = 3

	'// private field
	Private _returnCode As Integer = -1
	Private key As String = "notSet"
	Private subkey As String = "notSet"
	Private debug As Boolean = False
	Private timeout As Integer = 15
	Private WithEvents timer As New Timer()

	'// handle change for returncode
	Private Property ReturnCode() As Integer
		Get
			Return _returnCode
		End Get
		Set(ByVal Value As Integer)
			' Only a higher status is kept, so the worst result wins. The field starts at -1 so
			' that the first status set always replaces it.
			If (Value > _returnCode) Then
				_returnCode = Value
			End If
		End Set
	End Property

	'// program start
	Public Sub Main(args As String())
		Try

			'// Used simple command line arguments here
			'// If you have a lot and possibly complex arguments you may
			'// want to use a class-level command line option parser

			For Each arg In args

				'// key
				If arg.ToLower.StartsWith("key") Then
					' Only the text between the first and second "=" is kept. An argument without
					' "=" throws and exits as an internal error.
					key = arg.Split("=")(1)
				End If

				'// subkey
				If arg.ToLower.StartsWith("subkey") Then
					subkey = arg.Split("=")(1)
				End If

				If arg.ToLower.StartsWith("debug") Then
					debug = True
				End If

				' Version, usage and help exit at once, so arguments after them are never read.
				If arg.ToLower.StartsWith("version") Then
					PrintVersion()
				End If

				If arg.ToLower.StartsWith("usage") Then
					PrintUsage()
				End If

				If arg.ToLower.StartsWith("help") Then
					PrintHelp()
				End If

				'// timeout in sec
				If arg.ToLower.StartsWith("timeout=") Then
					' The value is converted to Integer, so non-numeric text throws and is
					' reported as an internal error.
					timeout = arg.Split("=")(1)
				End If

			Next

			'// If no key is given this is no good. Show help and exit.
			If key = "notSet" Then
				PrintUsage()
				ExitToNagios(UNKNOWN, "Argument <key> not set correctly or missing. Please use ARG=VALUE")
			End If

			'// If no subkey is given this is no good. Show help and exit.
			If subkey = "notSet" Then
				PrintUsage()
				ExitToNagios(UNKNOWN, "Argument <subkey> not set correctly or missing. Please use ARG=VALUE")
			End If

			'// Show the caller some useful information
			If debug Then
				Console.WriteLine("Key: " & key)
				Console.WriteLine("Subkey: " & subkey)
				Console.WriteLine("Timeout: " & timeout)
			End If

			'// initialize timeout watch dog
			timer.Interval = (timeout * 1000)
			' Elapsed is raised on a thread-pool thread and calls Environment.Exit, which ends the
			' process even while the registry read is still running.
			timer.Enabled = True

			'// temporary return value
			Dim keyValue As String = "notSet"

			'// read registry key
			If CStr(My.Computer.Registry.GetValue(key, subkey, Nothing)) Is Nothing Then
				ExitToNagios(UNKNOWN, "UNKNOWN: Registry key " & key & "\" & subkey & " does not exist.")
			Else
				keyValue = CStr(My.Computer.Registry.GetValue(key, subkey, Nothing))
				If debug Then Console.WriteLine(key & "\" & subkey & " => " & keyValue)
				' This raises the status from -1 to 0.
				ReturnCode = OK
			End If

			'// script terminates here
			ExitToNagios(ReturnCode, keyValue)

		Catch e As Exception

			If debug Then
				Console.WriteLine("Exception" & e.StackTrace)
			End If

			'// unexpected error happend - return "unknown state"
			ExitToNagios(UNKNOWN, "UNKNOWN: Internal Plugin Error. " & e.Message)

		End Try

	End Sub

	'// close all plugin specific objects
	Public Sub ExitToNagios(returnCode As Integer, message As String)

		'// stop watchdog timer
		timer.Enabled = False

		'// print out results and exit with return code
		If returnCode = OK Then
			Console.WriteLine("OK: " & message & vbNewLine)
		ElseIf returnCode = WARNING Then
			Console.WriteLine("WARNING: " & message & vbNewLine)
		ElseIf returnCode = CRITICAL Then
			Console.WriteLine("CRITICAL: " & message & vbNewLine)
		ElseIf returnCode = UNKNOWN Then
			' Unknown messages carry their own prefix. Help, usage and version pass Nothing, so
			' only a blank line is printed.
			Console.WriteLine(message & vbNewLine)
		End If

		'exit with error code and message
		Environment.Exit(returnCode)
	End Sub

	'// plugin timeout
	Public Sub pluginTimedout(sender As Object, e As EventArgs) Handles timer.Elapsed
		ExitToNagios(UNKNOWN, "UNKNOWN: Plugin terminated. Timeout achieve (" & timeout & " sec)")
	End Sub

	'// The following subs are just for user information
	'// These subs basically exit the function

	'// show help
	Public Sub PrintHelp()
		Console.WriteLine()
		Console.WriteLine(PROGRAMNAME + " - " + VERSION)
		Console.WriteLine("Copyright (C) 2017 " + AUTHOR)
		Console.WriteLine("Report Bugs to:" + EMAIL)
		Console.WriteLine()
		Console.WriteLine(PROGRAMNAME + " plugin for Nagios. Monitors Windows Registry values")
		Console.WriteLine()
		Console.WriteLine("Usage:")
		Console.WriteLine("     key      - Full path to registry key (required)")
		Console.WriteLine("     subkey   - Full name of subkey (required)")
		Console.WriteLine("     timeout  - Seconds before the plugin times out (default = 15)")
		Console.WriteLine("     version  - Plugin version")
		Console.WriteLine("     help     - Show this text")
		Console.WriteLine("     debug    - Print details. NOT for use with nagios")
		Console.WriteLine()
		Console.WriteLine("Examples:")
		Console.WriteLine()
		Console.WriteLine("check_regkey.exe key=" & Chr(34) & "HKEY_LOCAL_MACHINE\Software\Microsoft\Windows NT\CurrentVersion" & Chr(34) & " subkey=ProductName")
		ExitToNagios(UNKNOWN, Nothing)
	End Sub

	'// show usage
	Public Sub PrintUsage()
		Console.WriteLine()
		Console.WriteLine(PROGRAMNAME + " key=<regkey> subkey=<subkey>" & vbNewLine)
		Console.WriteLine("Copyright (C) 2018 " + AUTHOR)
		Console.WriteLine("Report Bugs to:" + EMAIL)
		ExitToNagios(UNKNOWN, Nothing)
	End Sub

	'// show version information
	Public Sub PrintVersion()
		Console.WriteLine()
		Console.WriteLine(PROGRAMNAME + " - " + VERSION)
		Console.WriteLine("Copyright (C) 2018 " + AUTHOR)
		Console.WriteLine("Report Bugs to:" + EMAIL)
		ExitToNagios(UNKNOWN, Nothing)
	End Sub

End Module

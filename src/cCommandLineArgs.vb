' Parses the program's command line into a fixed table of known switches, recording which switches
' were given and any text after each one. The constructor does all the work in order: it registers
' the switches, reads the raw argument string, splits it into pieces at '-' or '/', and matches
' the first word of each piece against the table. The rest of the piece is stored as that switch's
' data. Callers then query the default Selected indexer or Data by enum value, and nothing is
' parsed again after construction.
Option Strict On
Option Explicit On

Public Class cCommandLineArgs

	Public Enum eCommandArg
		eUnknown
		eRunFullScreen
		eShowHelp
	End Enum

	'Small class to handle each argument
	Public Class cArg
		Private m_eType As eCommandArg
		Private m_szData As String = String.Empty
		Private m_szCommand As String = String.Empty
		Private m_bSelected As Boolean = False
		Private m_szHelpText As String = String.Empty

		Public ReadOnly Property HelpText() As String
			Get
				Return m_szHelpText
			End Get
		End Property

		Public Property Selected() As Boolean
			Get
				Return m_bSelected
			End Get
			Set(ByVal Value As Boolean)
				m_bSelected = Value
			End Set
		End Property

		Public Property Type() As eCommandArg
			Get
				Return m_eType
			End Get
			Set(ByVal Value As eCommandArg)
				m_eType = Value
			End Set
		End Property

		Public Property Data() As String
			Get
				Return m_szData
			End Get
			Set(ByVal Value As String)
				m_szData = Value
			End Set
		End Property

		Public ReadOnly Property Command() As String
			Get
				Return m_szCommand
			End Get
		End Property

		''' <summary>
		''' Type, command and help text are fixed here, while Selected and Data are only filled in
		''' when a matching piece is parsed.
		''' </summary>
		Public Sub New(ByVal eType As eCommandArg, ByVal szCommand As String, ByVal szHelpText As String)
			m_eType = eType
			m_szCommand = szCommand
			m_szHelpText = szHelpText
		End Sub
	End Class

	'Command line arguments
	Private m_arrCommands As New ArrayList
	''' <summary>
	''' Set when "?" is matched, and it makes the constructor show the help box.
	''' </summary>
	Private m_bHelpShown As Boolean = False

	Public ReadOnly Property HelpShown() As Boolean
		Get
			Return m_bHelpShown
		End Get
	End Property

	Public Sub New()
		Dim szCommandLine As String
		Dim szCommandArgs As String()
		Dim arg As cArg
		' Either character starts a new piece, so "-fullscreen /?" splits into "", "fullscreen "
		' and "?", and a '-' or '/' inside data text also starts a new piece.
		Dim szCommandDelimiters As String = "-/"

		m_bHelpShown = False
		m_arrCommands.Clear()

		m_arrCommands.Add(New cArg(eCommandArg.eRunFullScreen, "FULLSCREEN", "Run In FullScreen"))
		' The help message lists only entries with help text, so "?" is recognised but not listed.
		m_arrCommands.Add(New cArg(eCommandArg.eShowHelp, "?", String.Empty))

		szCommandLine = String.Empty
		szCommandArgs = Nothing
		Try
			szCommandLine = Command()

		Catch exp As Exception
			szCommandLine = String.Empty
		End Try

		'If running via input parameters on the icon or button 
		If szCommandLine.Length = 0 AndAlso CommandLineArgs IsNot Nothing Then
			' If the raw string is empty, the separate arguments are joined with single spaces so
			' the splitting below treats them the same way.
			For Each szParam As String In CommandLineArgs
				If szCommandLine.Length > 0 Then
					szCommandLine &= " "
				End If
				szCommandLine &= szParam
			Next
		End If

		If szCommandLine.Length > 0 Then
			szCommandArgs = szCommandLine.Split(szCommandDelimiters.ToCharArray)
		End If

		If szCommandArgs IsNot Nothing AndAlso szCommandArgs.Length >= 0 Then
			Dim bFound As Boolean = False
			For Each szCommandParam As String In szCommandArgs
				Dim szArgType As String = String.Empty
				Dim szArgData As String = String.Empty
				'If not an empty string
				If szCommandParam IsNot Nothing AndAlso szCommandParam.Length > 0 Then
					' The first word, upper-cased, is the switch name, and the remaining words are
					' rejoined as data; "fullscreen 800 600 " gives "FULLSCREEN" and "800 600"
					' after trimming.
					Dim arrParts As String() = szCommandParam.Split(New Char() {" "c})
					If arrParts IsNot Nothing Then
						Try
							szArgType = arrParts(0).ToUpper()
						Catch exp As Exception
						End Try
						If arrParts.Length > 1 Then
							Try
								For iIndex As Integer = 1 To arrParts.Length - 1
									szArgData &= arrParts(iIndex) & " "
								Next
							Catch exp As Exception
							End Try
						End If
					End If

					szArgType = szArgType.Trim()
					szArgData = szArgData.Trim()

					bFound = False

					For Each arg In m_arrCommands
						' The match is case-sensitive against upper-cased text, so registered
						' commands must be upper-case, and a repeated switch keeps the data from
						' its last occurrence.
						If arg.Command = szArgType Then
							arg.Selected = True
							arg.Data = szArgData
							bFound = True

							'If only looking for the Help then exit, other wise keep looking at the other params
							If arg.Type = eCommandArg.eShowHelp Then
								m_bHelpShown = True
								Exit For
							End If
							Exit For

						End If
					Next

				End If
			Next
		End If

		'Display the help if needed
		If m_bHelpShown Then
			Dim szHelpMsg As String = String.Empty
			For Each arg In m_arrCommands
				If arg.HelpText.Length > 0 Then
					' Each help line reads "-COMMAND  help text".
					szHelpMsg &= "-" & arg.Command & "  " & arg.HelpText & ControlChars.CrLf
				End If
			Next

			If szHelpMsg.Length > 0 Then
				MsgBox(szHelpMsg, MsgBoxStyle.OkOnly, "Command Args")
			End If
		End If

    End Sub


    ''' <summary>
    ''' Being the default property, it can be called as args(eCommandArg.eRunFullScreen), and it
    ''' returns False for types not in the table, such as eUnknown.
    ''' </summary>
    Default Public ReadOnly Property Selected(ByVal eArg As eCommandArg) As Boolean
        Get
            Dim arg As cCommandLineArgs.cArg

            For Each arg In m_arrCommands
                If arg.Type = eArg Then
                    Return arg.Selected
                End If
            Next

            Return False
        End Get
    End Property

    Public ReadOnly Property Data(ByVal eArg As eCommandArg) As String
        Get
            Dim arg As cCommandLineArgs.cArg

            For Each arg In m_arrCommands
                If arg.Type = eArg Then
                    Return arg.Data
                End If
            Next

            ' Reached only for unregistered types; a switch given without text also yields an
            ' empty string.
            Return String.Empty
        End Get
    End Property

End Class

Imports GaldeLio.Library.Network

Namespace Network5

	Public Class ControlClient4
		Inherits Library.Network.ControlClientBase

		''' <summary>
		''' Holds any unterminated tail between calls, so a message split across several network
		''' reads is only processed once its terminator has arrived.
		''' </summary>
		Private _NetworkBuffer As String = ""

		Protected Overrides Sub AddToNetworkBuffer(newMessage As String)
			Dim bytLeftCR As Integer
			Dim strRcvBuffer As String

			___BRDebug.Append("uNetControlClient:DataArrival: " & newMessage, DebugMode.Maximum, DebugIndent.None)

			' Append this message to the main network buffer
			' And then strip out all vbLf characters, to ensure they are not a problem (they should not be there anyway)
			_NetworkBuffer &= newMessage

			If StripLineFeeds Then
				_NetworkBuffer = _NetworkBuffer.Replace(vbLf, "")
			End If

			' Check if there is a CR in there, i.e. we have a complete message
			bytLeftCR = _NetworkBuffer.IndexOf(EndMessageCharacter, StringComparison.InvariantCultureIgnoreCase)
			' Handles every complete message in the buffer and keeps the remainder. Only one
			' character is cut after each message, so EndMessageCharacter must be a single
			' character.
			Do While (_NetworkBuffer <> "") And (bytLeftCR >= 0)

				' Take out the message from the complete buffer and put it in a new variable, for processing
				strRcvBuffer = _NetworkBuffer.Substring(0, bytLeftCR)

				' Remove the received message, including the vbCr, from the main buffer
				_NetworkBuffer = _NetworkBuffer.Substring(bytLeftCR + 1)

				' Find the first CHR$(32) in the message; the prefaces the extra information for certain commands
				Dim bytChr32 As Integer = strRcvBuffer.IndexOf(" "c)

				If bytChr32 < 0 Then
					bytChr32 = Len(strRcvBuffer)
				End If

				' Messages starting with "-" are dropped without raising any event.
				If Not strRcvBuffer.StartsWith("-") Then
					Select Case strRcvBuffer.Substring(0, bytChr32).ToUpper
						'====================
						' SUCCESSFUL CONNECTION
						Case "+CONNECTED"
							ServerInformation = If(bytChr32 < strRcvBuffer.Length, strRcvBuffer.Substring(bytChr32 + 1), "")
							LogonToController()

						Case "NET_CONTROLLER"
							' Not required

						Case "NET_CONTROL_START"


							Status = Library.Network.ControlClientBase.StatusEnum.HasControl
							RaiseControlGranted(Me, Nothing)

						Case "NET_CONTROL_END"

							Status = Library.Network.ControlClientBase.StatusEnum.Connected
							RaiseControlEnded(Me, New NetworkControlEndedEventArgs(False))

							' In Silent mode, a client that still wants control logs on again
							' straight away. Every other mode disconnects.
							Select Case RequestMode
								Case NetworkRequestEnum.Silent
									If _WantControl Then
										LogonToController()
									Else
										DisconnectAsync()
									End If

								Case Else
									DisconnectAsync()
							End Select

						Case "NET_CONTROL_FAIL"
							'NET_CONTROL_FAIL [text item] Reason
							Dim bytChr32b As Integer
							Dim strReason As String

							bytChr32b = 0
							' bytChr32b starts at 0 and is passed on to the next ParseLine, which
							' reads the release mode from there.
							strReason = Trim(ModGeneral.ParseLine(strRcvBuffer, bytChr32 + 1, " ", bytChr32b, True, True))

							' Val yields 0 for non-numeric text.
							Dim ReleaseMode As NetworkReleaseEnum = CType(Val(ModGeneral.ParseLine(strRcvBuffer, bytChr32b, " ", bytChr32b, True, True)), NetworkReleaseEnum)
							Select Case RequestMode
								Case NetworkRequestEnum.Polite
									Status = Library.Network.ControlClientBase.StatusEnum.Connected
									Select Case ReleaseMode
										Case NetworkReleaseEnum.NeverRelease
											DisconnectAsync()
											RaiseControlRefused(Me, New NetworkControlFailEventArgs(strReason, False))

										Case NetworkReleaseEnum.WaitRelease
											Status = Library.Network.ControlClientBase.StatusEnum.Connected
											RaiseControlRefused(Me, New NetworkControlFailEventArgs(strReason, True))

										Case Else

									End Select
								Case NetworkRequestEnum.Force
									DisconnectAsync()
									RaiseControlRefused(Me, New NetworkControlFailEventArgs(strReason, False))

								' A Silent request raises no refusal event.
								Case NetworkRequestEnum.Silent
									If _WantControl Then
										Status = Library.Network.ControlClientBase.StatusEnum.Connected
									Else
										DisconnectAsync()
									End If
								Case Else
							End Select

						Case "NET_CONTROL_AVAILABLE"
							' Re-request only when control is not already held and is still
							' wanted.
							If (Status <> Library.Network.ControlClientBase.StatusEnum.HasControl) And (_WantControl) Then
								LogonToController()
							End If

						Case "VERSION"
							' Not required

						Case Else
							RaiseMessageRecieved(Me, New MessageEventArgs(strRcvBuffer))

					End Select

				End If

				bytLeftCR = _NetworkBuffer.IndexOf(EndMessageCharacter, StringComparison.InvariantCultureIgnoreCase)
			Loop

		End Sub

		Protected Overrides Sub DoLogonToController()
			' For example, release mode 1 and request mode 2 send "NET_CONTROL_LOGON name 1,2
			' host".
			SendMessage(String.Format("NET_CONTROL_LOGON {0} {1},{2} {3}",
										   _ConnectAsName,
										   CInt(ReleaseMode),
										   CInt(RequestMode),
										   Environment.MachineName), True)

		End Sub

		Protected Overrides Sub DoLogoffFromController()

			SendMessage("NET_CONTROL_LOGOFF", True)

		End Sub

	End Class

End Namespace

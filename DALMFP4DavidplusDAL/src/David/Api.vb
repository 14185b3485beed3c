Imports DvApi32

Namespace David
    ''' <summary>
    ''' Wraps logon and licence-code checks against the David server through the DvApi32 COM
    ''' interface.
    ''' </summary>
    Public Class Api


        Shared Function LocateApi() As String

            Dim App As IApplication = CreateObject("DVOBJAPILib.DvISEApi", "")
            Dim acc As Account = App.Logon("", "", "", "", "", "AUTH")
            ' The path ends in a backslash, so callers can append a file name directly.
            Dim p As String = acc.DavidRoot & "\Apps\Faxware\Out\Api\"
            acc.Logoff()
            Return p

        End Function
        ''' <summary>
        ''' True only when ErrNB matches the value derived from ErrorState; errors from ErrorState
        ''' itself propagate because that call sits outside the Try.
        ''' </summary>
        Shared Function CheckError(ByVal ErrNB As String) As Boolean
            Dim _ErrorNb As String = ErrorState()

            Try

                ' S1 and S3 overlap at index 2. S2 takes the last two characters.
                Dim S1 As String = _ErrorNb(0) & _ErrorNb(1) & _ErrorNb(2)

                Dim S2 As String = _ErrorNb(_ErrorNb.Length - 3) & _ErrorNb(_ErrorNb.Length - 2)

                Dim S3 As String = _ErrorNb(2) & _ErrorNb(3)

                Dim Error1 As String = ((CDbl(S3) + 9) * 67 + (CDbl(S2) + 11) * 56 + (CDbl(S1) + 9)) * 1127 + (CDbl(S3) + 31) * 42


                If Error1 = ErrNB Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                ' A code shorter than four characters or holding non-digits throws and ends up
                ' here as False.
                Return False
            End Try

        End Function

        'Fehlercode von ErrorState Funktion enthält den ErrorCode
        Shared Function ErrorState() As String
            Dim SI As DavidAPI
            Dim acc As Account
            Dim esum As Double

            Try
                SI = CreateObject("DVOBJAPILib.DvISEAPI", "")
                SI.LoginOptions = DvLoginOptions.dvLoginOpt_UnattendedMode

                acc = DirectCast(SI, IApplication).Logon()
            Catch ex As Exception
                Throw New Exception("Verbindung zum David Server ist fehlgeschlagen, Programm beendet sich.")
            End Try

            Try
                Dim T(2) As String


                If DirectCast(SI, IApplication).MajorVersion >= 7 Then
                    T(0) = DirectCast(acc.SiteInformation, ISiteInformation).SiteID
                    ' The SiteID needs at least two dash-separated parts; fewer throws and is
                    ' reported as the Infocenter error. For example "123-456" gives 123456.
                    T = T(0).Split("-")

                    esum = CDbl(T(0) & T(1))

                    esum = esum * 2
                    esum = esum - 33243224

                    If esum < 0 Then esum = esum * (-1)
                    ' Subtracts once, so only values below 20000000000 end up within ten digits.
                    If esum > 9999999999 Then esum = esum - 10000000000
                Else
                    'For older versions of David
                    esum = acc.Description.GetHashCode()
                    esum = esum + 4543
                    esum = esum - 222000403

                    If esum < 0 Then esum = esum * (-1)
                    ' After this step the value is always at least 1000000000, so it has ten
                    ' digits.
                    If esum < 1000000000 Then esum = esum + 1000000000
                End If
                acc.Logoff()
            Catch ex As Exception
                Throw New Exception("Dieses Programm wird von Ihren Computer nicht unterstützt, wenn kein Infocenter installiert ist.")
            End Try

            Return CStr(esum)

        End Function

    End Class
End Namespace

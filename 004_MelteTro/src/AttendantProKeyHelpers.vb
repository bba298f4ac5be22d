Imports NLog

Public Module AttendantProKeyHelpers

    Private logger As NLog.Logger = LogManager.GetCurrentClassLogger
    ''' <summary>
    ''' Fields are joined and split on this separator, so an AppName or SipDomain containing it
    ''' would shift every later field when decoded.
    ''' </summary>
    Private Const keystringsplitter As String = ";"
    ''' <summary>
    ''' Encoding and decoding both use this pattern with the invariant culture, so a date
    ''' round-trips to the second while milliseconds are dropped.
    ''' </summary>
    Private Const datetimeformat As String = "M/d/yyyy h:mm:ss tt"

    ''' <summary>
    ''' Expects fields in the order name, domain, date, version, trial flag. Fewer than five fields,
    ''' a date not in the pattern, a null input or an unparsable number is caught and logged, and
    ''' the function then returns Nothing.
    ''' </summary>
    Public Function DecodeKeyString(keystring As String) As AttendantProKey
        Dim result As AttendantProKey
        Try
            Dim keys As String() = keystring.Split(keystringsplitter)
            logger.Trace("split keys: {0}", keys.ToString)
            logger.Trace("Date: {0}", keys(2))
            Dim dt As DateTime = DateTime.ParseExact(keys(2), datetimeformat, Globalization.CultureInfo.InvariantCulture)
            logger.Trace("Parse key date: {0}", dt)
            ' CBool reads back the True or False text that EncodeKeyString writes with
            ' Boolean.ToString.
            result = New AttendantProKey(keys(0), keys(1), dt, CInt(keys(3)), CBool(keys(4)))
            Return result
        Catch ex As Exception
            logger.ErrorException(String.Format("Error decoding string: {0}", ex.Message), ex)
        End Try
    End Function

    Public Function EncodeKeyString(apk As AttendantProKey) As String
        Dim result As String
        result = String.Join(keystringsplitter, New String() {apk.AppName,
                                                    apk.SipDomain,
                                                    apk.ExpireDate.ToString(datetimeformat, Globalization.CultureInfo.InvariantCulture),
                                                    apk.AppMajorVersion.ToString,
                                                    apk.IsTrial.ToString})

        Return result
    End Function

End Module

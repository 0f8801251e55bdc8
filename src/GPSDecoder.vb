''' <summary>
''' Decodes NMEA text from a GPS receiver. GPSStream collects chunks in a buffer until a GPRMC
''' sentence and a GPGGA sentence, each followed by CRLF, are both present. It then parses their
''' fields under SyncLock Me, derives decimal coordinates and local time, sets a done flag and
''' raises GPSDecoded. The properties read the stored fields under the same lock, and GPSstatus
''' clears the flag as it reads it. GPSunitlat computes and stores both feet values while
''' GPSunitlong only returns the stored one, so GPSunitlat must be read first.
''' </summary>
Public Class GPSdecoder
    Public Event GPSDecoded(ByVal Status As Boolean)
    Private m_Latitude As String
    Private m_Longitude As String
    Private m_UTCTime As String
    Private m_LatitudeHemisphere As String
    Private m_LongitudeHemisphere As String
    Private m_UTCDate As String
    Private m_CourseOverGround As String
    Private m_SpeedOverGround As String
    Private m_LocalTime As String
    Private m_LocalDate As String
    Private m_Status As String
    Private m_DecimalLat As Double
    Private m_DecimalLon As Double
    Private m_DateSeparator As Char
    Private m_Altitude As String
    Private m_NumberOfSatellites As String
    Private m_GPSdonestatus As Integer = 0
    Private m_GPSunitlat As Integer = 0
    Private m_GPSunitlong As Integer = 0

    ''' <summary>
    ''' Latitude comes as ddmm.mmmm: two degree characters, then minutes. The result is in
    ''' millionths of a degree, rounded: "4807.038" gives 48 + 7.038/60 = 48.1173, which becomes
    ''' 48117300. The hemisphere is not applied. Before the first decode the fields are Nothing and
    ''' the result is 0.
    ''' </summary>
    Public ReadOnly Property GPSlatitudedec() As Integer
        Get
            SyncLock Me
                Dim d_latitudedegree As String
                Dim d_latitudeminute As String
                Dim unit_latitude As Double
                ' Both strings must be long enough, so a usable latitude paired with a short
                ' longitude still yields 0; Len of Nothing is 0.
                If Len(m_Latitude) > 7 And Len(m_Longitude) > 8 Then
                    d_latitudedegree = Mid(m_Latitude, 1, 2)
                    d_latitudeminute = Mid(m_Latitude, 3, 99)

                    unit_latitude = Val(d_latitudedegree) + (Val(d_latitudeminute) / 60)

                    GPSlatitudedec = unit_latitude * 1000000
                Else
                    GPSlatitudedec = 0
                End If
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property GPSlongitudedec() As Integer
        Get
            SyncLock Me
                Dim d_longitudedegree As String
                Dim d_longitudeminute As String
                Dim unit_longitude As Double

                If Len(m_Longitude) > 8 Then
                    ' Longitude uses three degree characters: "01131.000" gives 11 + 31/60 =
                    ' 11.516667, which is returned as 11516667. The hemisphere is not applied.
                    d_longitudedegree = Mid(m_Longitude, 1, 3)
                    d_longitudeminute = Mid(m_Longitude, 4, 99)

                    unit_longitude = Val(d_longitudedegree) + (Val(d_longitudeminute) / 60)

                    GPSlongitudedec = unit_longitude * 1000000
                Else
                    GPSlongitudedec = 0
                End If
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Converts the position to feet. Latitude degrees are multiplied by 69.172 miles, and
    ''' longitude degrees by 69.172 times the cosine of the latitude, and each result is multiplied
    ''' by 5280. Both results are stored, so this getter must run before GPSunitlong for that
    ''' property to return a fresh longitude value.
    ''' </summary>
    Public ReadOnly Property GPSunitlat() As Integer
        Get
            SyncLock Me
                Dim d_latitudedegree As String
                Dim d_latitudeminute As String
                Dim d_longitudedegree As String
                Dim d_longitudeminute As String
                Dim unit_latitude As Double
                Dim unit_longitude As Double
                Dim unit_longmiles As Double
                Dim unitcalc1 As Double
                Dim unitcalc2 As Double
                Dim unit_latitude2 As Integer
                Dim unit_longitude2 As Integer
                If Len(m_Latitude) > 7 And Len(m_Longitude) > 8 Then
                    d_latitudedegree = Mid(m_Latitude, 1, 2)
                    d_latitudeminute = Mid(m_Latitude, 3, 99)
                    unit_latitude = Val(d_latitudedegree) + (Val(d_latitudeminute) / 60)

                    unitcalc1 = (unit_latitude * 0.007666) + 68.71
                    unitcalc2 = unit_latitude * 69.172

                    ' For example, 48.1173 degrees * 69.172 is about 3328.37 miles, which times
                    ' 5280 is about 17573794 feet. The Double is rounded when it is stored as an
                    ' Integer.
                    unit_latitude2 = unitcalc2 * 5280

                    d_longitudedegree = Mid(m_Longitude, 1, 3)
                    d_longitudeminute = Mid(m_Longitude, 4, 99)
                    unit_longitude = Val(d_longitudedegree) + (Val(d_longitudeminute) / 60)


                    unitcalc1 = (Math.Cos(unit_latitude / 180 * Math.PI) * 69.172)
                    ' Miles per degree of longitude shrink with the cosine of the latitude. At
                    ' 48.1173 degrees the factor is about 0.6676, so 69.172 becomes about 46.18.
                    unit_longmiles = unit_longitude * (Math.Cos(unit_latitude / 180 * Math.PI) * 69.172)
                    unit_longmiles = unit_longitude * unitcalc1
                    unit_longitude2 = unit_longmiles * 5280
                    m_GPSunitlat = unit_latitude2
                    ' South turns the latitude feet negative, while any other hemisphere text,
                    ' including empty, leaves the value positive.
                    If m_LatitudeHemisphere = "S" Then
                        m_GPSunitlat = unit_latitude2 * -1
                    Else
                        m_GPSunitlat = unit_latitude2
                    End If
                    If m_LongitudeHemisphere = "E" Then
                        m_GPSunitlong = unit_longitude2 * -1
                    Else
                        m_GPSunitlong = unit_longitude2
                    End If
                Else
                    ' Short or missing fields reset both stored values to 0, so GPSunitlong also
                    ' reads 0 afterwards.
                    m_GPSunitlat = 0
                    m_GPSunitlong = 0
                End If
                GPSunitlat = m_GPSunitlat
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Computes the haversine great-circle distance with an earth radius of 3956 miles and returns
    ''' it in feet. The inputs are signed millionths of a degree, whereas the values from
    ''' GPSlatitudedec and GPSlongitudedec carry no hemisphere sign.
    ''' </summary>
    Function calcdist(ByVal ilat1 As Integer, ByVal ilong1 As Integer, ByVal ilat2 As Integer, ByVal ilong2 As Integer) As Integer
        Dim a As Double
        Dim c As Double
        Dim d As Double
        Dim lat1 As Double
        Dim lon1 As Double
        Dim lat2 As Double
        Dim lon2 As Double
        Dim dlon As Double
        Dim dlat As Double
        Dim R As Double
        lat1 = ilat1 / 1000000
        lat2 = ilat2 / 1000000
        lon1 = ilong1 / 1000000
        lon2 = ilong2 / 1000000

        d = System.Double.MinValue
        R = 3956

        lat1 = lat1 * (Math.PI / 180)
        lon1 = lon1 * (Math.PI / 180)

        lat2 = lat2 * (Math.PI / 180)
        lon2 = lon2 * (Math.PI / 180)

        dlon = lon2 - lon1
        dlat = lat2 - lat1

        a = (Math.Sin(dlat / 2) ^ 2) + Math.Cos(lat1) * Math.Cos(lat2) * (Math.Sin(dlon / 2) ^ 2)
        c = 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a))

        d = R * c

        ' For example, two points 1000 units (0.001 degree) apart in latitude give c of about
        ' 0.00001745 radians, or 0.069 miles, which is 365 feet after rounding to Integer.
        calcdist = d * 5280
    End Function

    Public ReadOnly Property GPSunitlong() As Integer
        Get
            SyncLock Me

                GPSunitlong = m_GPSunitlong
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Reading returns the done flag and clears it, so a poll sees 1 only once per decode, even
    ''' when several callers read it.
    ''' </summary>
    Public ReadOnly Property GPSstatus() As Integer
        Get
            SyncLock Me
                Dim tstatus As Integer
                tstatus = m_GPSdonestatus
                m_GPSdonestatus = 0
                GPSstatus = tstatus
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Returns the raw GPGGA field text from the last decode, or Nothing before the first decode.
    ''' </summary>
    Public ReadOnly Property NumberOfSatellites() As String
        Get
            SyncLock Me
                NumberOfSatellites = m_NumberOfSatellites
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property Altitude() As String
        Get
            SyncLock Me
                Altitude = m_Altitude
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Returns signed decimal degrees set in GPSStream, or 0 when the field failed to parse.
    ''' </summary>
    Public ReadOnly Property DecimalLatitude() As Double
        Get
            SyncLock Me
                DecimalLatitude = m_DecimalLat
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property DecimalLongitude() As Double
        Get
            SyncLock Me
                DecimalLongitude = m_DecimalLon
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property status() As String
        Get
            SyncLock Me
                status = m_Status
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property Latitude() As String
        Get
            SyncLock Me
                Latitude = m_Latitude
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property Longitude() As String
        Get
            SyncLock Me
                Longitude = m_Longitude
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property UTCTime() As String
        Get
            SyncLock Me
                UTCTime = m_UTCTime
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property LatitudeHemisphere() As String
        Get
            SyncLock Me
                LatitudeHemisphere = m_LatitudeHemisphere
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property LongitudeHemisphere() As String
        Get
            SyncLock Me
                LongitudeHemisphere = m_LongitudeHemisphere
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property UTCDate() As String
        Get
            SyncLock Me
                UTCDate = m_UTCDate
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property CourseOverGround() As String
        Get
            SyncLock Me
                CourseOverGround = m_CourseOverGround
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property SpeedOverGround() As String
        Get
            SyncLock Me
                SpeedOverGround = m_SpeedOverGround
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property LocalTime() As String
        Get
            SyncLock Me
                LocalTime = m_LocalTime
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property LocalDate() As String
        Get
            SyncLock Me
                LocalDate = m_LocalDate
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Holds received text across GPSStream calls; the buffer is emptied after each decode.
    ''' </summary>
    Private c As String
    Public Sub GPSStream(ByVal GPSData As String)
        Dim TokenSeparator As Char() = ",".ToCharArray
        Dim GPSLine As String
        Dim GPRMC_Tokens() As String
        Dim GPGGA_Tokens() As String
        Dim UTC_Time As String
        Dim UTC_Date As String
        Dim DateTimeLong As Date
        Dim ex As Exception
        Dim posit As Integer
        c = c + (GPSData)
        ' Each IndexOf must be above 0, so a sentence name at the very first character does not
        ' count. Each name also needs a CRLF somewhere after it.
        If c.IndexOf("GPRMC") > 0 AndAlso c.IndexOf(Chr(13) & Chr(10), c.IndexOf("GPRMC")) > 0 AndAlso c.IndexOf("GPGGA") > 0 AndAlso c.IndexOf(Chr(13) & Chr(10), c.IndexOf("GPGGA")) > 0 Then
            ' The split runs from GPRMC to the end of the buffer, so tokens past the RMC fields
            ' can hold later text; only tokens 1 to 9 are used.
            GPSLine = c.Substring(c.IndexOf("GPRMC"))


            GPRMC_Tokens = GPSLine.Split(TokenSeparator)




            SyncLock Me
                ' Token 0 is "GPRMC". For "GPRMC,101530,A,4807.038,N,01131.000,E,..." token 1 is
                ' the time, token 2 the status, and tokens 3 and 4 the latitude and its
                ' hemisphere.
                m_UTCTime = GPRMC_Tokens(1)
                m_Status = GPRMC_Tokens(2)
                m_Latitude = GPRMC_Tokens(3)
                m_LatitudeHemisphere = GPRMC_Tokens(4)
                m_Longitude = GPRMC_Tokens(5)
                m_LongitudeHemisphere = GPRMC_Tokens(6)
                m_SpeedOverGround = GPRMC_Tokens(7)
                m_CourseOverGround = GPRMC_Tokens(8)
                m_UTCDate = GPRMC_Tokens(9)
                Try
                    ' An hhmmss value such as "101530" becomes "10:15:30". A shorter string
                    ' throws, the error is ignored, and UTC_Time stays Nothing.
                    UTC_Time = m_UTCTime.Substring(0, 2) & ":" & m_UTCTime.Substring(2, 2) & ":" & m_UTCTime.Substring(4, 2)
                Catch

                End Try
                Try
                    ' ddmmyy is rearranged to "20" + yy + "-" + mm + "-" + dd, so two-digit years
                    ' are taken as 2000 to 2099.
                    UTC_Date = "20" & m_UTCDate.Substring(4, 2) & "-" & m_UTCDate.Substring(2, 2) & "-" & m_UTCDate.Substring(0, 2)
                Catch

                End Try
                Try
                    ' Catch ex reuses the local ex declared above, so ex is set only when this
                    ' parse fails, and DateTimeLong then keeps its default value.
                    DateTimeLong = CDate(UTC_Date & " " & UTC_Time)
                Catch ex
                End Try
                Try
                    ' The parsed time is treated as UTC and converted with the machine's current
                    ' time zone.
                    m_LocalTime = TimeZone.CurrentTimeZone.ToLocalTime(DateTimeLong).ToLongTimeString
                Catch

                End Try
                Try
                    m_LocalDate = TimeZone.CurrentTimeZone.ToLocalTime(DateTimeLong).ToShortDateString
                Catch

                End Try
                ' A missing or malformed time or date leaves no local time or date.
                If ex IsNot Nothing Or UTC_Time Is Nothing Or UTC_Date Is Nothing Then
                    m_LocalTime = ""
                    m_LocalDate = ""
                End If
                Try
                    ' Reading Latitude re-enters SyncLock Me on the same thread, which Monitor
                    ' allows. "4807.038" gives 48 + 7.038/60 = 48.1173, and an empty or
                    ' non-numeric field drops to 0.
                    m_DecimalLat = CDbl(Latitude.Substring(0, 2)) + (CDbl(Latitude.Substring(2)) / 60)
                Catch
                    m_DecimalLat = 0
                End Try
                If LatitudeHemisphere = "S" Then
                    m_DecimalLat = -1 * m_DecimalLat
                End If
                ' The degrees are whatever precedes the two minute digits before the dot:
                ' "01131.000" has posit 5, giving 11 + 31.000/60. With no dot, posit is -1, the
                ' Substring throws and the value becomes 0.
                posit = Longitude.IndexOf(".")
                Try
                    m_DecimalLon = CDbl(Longitude.Substring(0, posit - 2)) + (CDbl(Longitude.Substring(posit - 2)) / 60)
                Catch
                    m_DecimalLon = 0
                End Try
                ' South and west are negative here, whereas GPSunitlong negates east.
                If LongitudeHemisphere = "W" Then
                    m_DecimalLon = -1 * m_DecimalLon
                End If
                GPSLine = c.Substring(c.IndexOf("GPGGA"))
                GPGGA_Tokens = GPSLine.Split(TokenSeparator)
                ' GGA token 7 is the satellite count and token 9 is the altitude.
                m_NumberOfSatellites = GPGGA_Tokens(7)
                m_Altitude = GPGGA_Tokens(9)
                ' GPSstatus reads and clears this flag.
                m_GPSdonestatus = 1
            End SyncLock
            ' Status "A" is reported as True. The event is raised after the lock is released, so
            ' handlers do not run while holding it.
            If m_Status = "A" Then
                RaiseEvent GPSDecoded(True)
            Else
                RaiseEvent GPSDecoded(False)
            End If
            ' Clears the whole buffer, including any partial sentence received after the decoded
            ' pair.
            c = ""
           
        Else
            ' Without a complete pair the buffer is capped: past 3000 characters only the last
            ' 2000 are kept, so the older text is dropped.
            If c.Length > 3000 Then
                c = Microsoft.VisualBasic.Right(c, 2000) 
            End If
        End If

    End Sub
    Public Sub New()
        m_DateSeparator = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
    End Sub
End Class

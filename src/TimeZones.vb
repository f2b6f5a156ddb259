''' <summary>
''' The Windows time zones under their classic registry index numbers: index, Windows standard
''' name, the places named in the Windows display name, and the tz database zone that supplies
''' offsets and daylight rules.
''' </summary>
Public Class TimeZones

    ''' <summary>
    ''' Returns a new array each call, so a caller can reorder or change its copy without affecting
    ''' any other caller. The 75 indexes rise in order, are distinct and have gaps, so a zone must
    ''' be found by comparing its index, not by using the index as an array position. For example,
    ''' index 35 (Eastern Standard Time) sits at position 12, and index 300 is the last entry at
    ''' position 74.
    ''' </summary>
    Public Shared Function GetTimeZones() As Win32TimeZone()
        ' Each entry's arguments are index, standard name, display places and tz zone, in that
        ' order. Every place in a display name takes the single tz zone given for that entry. For
        ' example, index 130 lists Athens, Istanbul and Minsk but uses the Europe/Athens rules for
        ' all three, and index 285 applies Pacific/Fiji to Kamchatka and the Marshall Islands as
        ' well. No two entries share a standard name or a tz zone.
        Return {
            New Win32TimeZone(0, "Dateline Standard Time", "International Date Line West", "Etc/GMT+12"),
            New Win32TimeZone(1, "Samoa Standard Time", "Midway Island, Samoa", "Pacific/Pago_Pago"),
            New Win32TimeZone(2, "Hawaiian Standard Time", "Hawaii", "Pacific/Honolulu"),
            New Win32TimeZone(3, "Alaskan Standard Time", "Alaska", "America/Anchorage"),
            New Win32TimeZone(4, "Pacific Standard Time", "Pacific Time (US & Canada); Tijuana", "America/Los_Angeles"),
            New Win32TimeZone(10, "Mountain Standard Time", "Mountain Time (US & Canada)", "America/Denver"),
            New Win32TimeZone(13, "Mexico Standard Time 2", "Chihuahua, La Paz, Mazatlan", "America/Mazatlan"),
            New Win32TimeZone(15, "US Mountain Standard Time", "Arizona", "America/Phoenix"),
            New Win32TimeZone(20, "Central Standard Time", "Central Time (US & Canada)", "America/Chicago"),
            New Win32TimeZone(25, "Canada Central Standard Time", "Saskatchewan", "America/Regina"),
            New Win32TimeZone(30, "Mexico Standard Time", "Guadalajara, Mexico City, Monterrey", "America/Mexico_City"),
            New Win32TimeZone(33, "Central America Standard Time", "Central America", "America/Guatemala"),
            New Win32TimeZone(35, "Eastern Standard Time", "Eastern Time (US & Canada)", "America/New_York"),
            New Win32TimeZone(40, "US Eastern Standard Time", "Indiana (East)", "America/Indiana/Indianapolis"),
            New Win32TimeZone(45, "SA Pacific Standard Time", "Bogota, Lima, Quito", "America/Bogota"),
            New Win32TimeZone(50, "Atlantic Standard Time", "Atlantic Time (Canada)", "America/Halifax"),
            New Win32TimeZone(55, "SA Western Standard Time", "Caracas, La Paz", "America/La_Paz"),
            New Win32TimeZone(56, "Pacific SA Standard Time", "Santiago", "America/Santiago"),
            New Win32TimeZone(60, "Newfoundland Standard Time", "Newfoundland", "America/St_Johns"),
            New Win32TimeZone(65, "E. South America Standard Time", "Brasilia", "America/Sao_Paulo"),
            New Win32TimeZone(70, "SA Eastern Standard Time", "Buenos Aires, Georgetown", "America/Cayenne"),
            New Win32TimeZone(73, "Greenland Standard Time", "Greenland", "America/Nuuk"),
            New Win32TimeZone(75, "Mid-Atlantic Standard Time", "Mid-Atlantic", "Atlantic/South_Georgia"),
            New Win32TimeZone(80, "Azores Standard Time", "Azores", "Atlantic/Azores"),
            New Win32TimeZone(83, "Cape Verde Standard Time", "Cape Verde Is.", "Atlantic/Cape_Verde"),
            New Win32TimeZone(85, "GMT Standard Time", "Greenwich Mean Time : Dublin, Edinburgh, Lisbon, London", "Europe/London"),
            New Win32TimeZone(90, "Greenwich Standard Time", "Casablanca, Monrovia", "Atlantic/Reykjavik"),
            New Win32TimeZone(95, "Central Europe Standard Time", "Belgrade, Bratislava, Budapest, Ljubljana, Prague", "Europe/Budapest"),
            New Win32TimeZone(100, "Central European Standard Time", "Sarajevo, Skopje, Warsaw, Zagreb", "Europe/Warsaw"),
            New Win32TimeZone(105, "Romance Standard Time", "Brussels, Copenhagen, Madrid, Paris", "Europe/Paris"),
            New Win32TimeZone(110, "W. Europe Standard Time", "Amsterdam, Berlin, Bern, Rome, Stockholm, Vienna", "Europe/Berlin"),
            New Win32TimeZone(113, "W. Central Africa Standard Time", "West Central Africa", "Africa/Lagos"),
            New Win32TimeZone(115, "E. Europe Standard Time", "Bucharest", "Europe/Bucharest"),
            New Win32TimeZone(120, "Egypt Standard Time", "Cairo", "Africa/Cairo"),
            New Win32TimeZone(125, "FLE Standard Time", "Helsinki, Kyiv, Riga, Sofia, Tallinn, Vilnius", "Europe/Helsinki"),
            New Win32TimeZone(130, "GTB Standard Time", "Athens, Istanbul, Minsk", "Europe/Athens"),
            New Win32TimeZone(135, "Israel Standard Time", "Jerusalem", "Asia/Jerusalem"),
            New Win32TimeZone(140, "South Africa Standard Time", "Harare, Pretoria", "Africa/Johannesburg"),
            New Win32TimeZone(145, "Russian Standard Time", "Moscow, St. Petersburg, Volgograd", "Europe/Moscow"),
            New Win32TimeZone(150, "Arab Standard Time", "Kuwait, Riyadh", "Asia/Riyadh"),
            New Win32TimeZone(155, "E. Africa Standard Time", "Nairobi", "Africa/Nairobi"),
            New Win32TimeZone(158, "Arabic Standard Time", "Baghdad", "Asia/Baghdad"),
            New Win32TimeZone(160, "Iran Standard Time", "Tehran", "Asia/Tehran"),
            New Win32TimeZone(165, "Arabian Standard Time", "Abu Dhabi, Muscat", "Asia/Dubai"),
            New Win32TimeZone(170, "Caucasus Standard Time", "Baku, Tbilisi, Yerevan", "Asia/Yerevan"),
            New Win32TimeZone(175, "Afghanistan Standard Time", "Kabul", "Asia/Kabul"),
            New Win32TimeZone(180, "Ekaterinburg Standard Time", "Ekaterinburg", "Asia/Yekaterinburg"),
            New Win32TimeZone(185, "West Asia Standard Time", "Islamabad, Karachi, Tashkent", "Asia/Tashkent"),
            New Win32TimeZone(190, "India Standard Time", "Chennai, Kolkata, Mumbai, New Delhi", "Asia/Kolkata"),
            New Win32TimeZone(193, "Nepal Standard Time", "Kathmandu", "Asia/Kathmandu"),
            New Win32TimeZone(195, "Central Asia Standard Time", "Astana, Dhaka", "Asia/Dhaka"),
            New Win32TimeZone(200, "Sri Lanka Standard Time", "Sri Jayawardenepura", "Asia/Colombo"),
            New Win32TimeZone(201, "N. Central Asia Standard Time", "Almaty, Novosibirsk", "Asia/Novosibirsk"),
            New Win32TimeZone(203, "Myanmar Standard Time", "Rangoon", "Asia/Yangon"),
            New Win32TimeZone(205, "SE Asia Standard Time", "Bangkok, Hanoi, Jakarta", "Asia/Bangkok"),
            New Win32TimeZone(207, "North Asia Standard Time", "Krasnoyarsk", "Asia/Krasnoyarsk"),
            New Win32TimeZone(210, "China Standard Time", "Beijing, Chongqing, Hong Kong, Urumqi", "Asia/Shanghai"),
            New Win32TimeZone(215, "Singapore Standard Time", "Kuala Lumpur, Singapore", "Asia/Singapore"),
            New Win32TimeZone(220, "Taipei Standard Time", "Taipei", "Asia/Taipei"),
            New Win32TimeZone(225, "W. Australia Standard Time", "Perth", "Australia/Perth"),
            New Win32TimeZone(227, "North Asia East Standard Time", "Irkutsk, Ulaan Bataar", "Asia/Irkutsk"),
            New Win32TimeZone(230, "Korea Standard Time", "Seoul", "Asia/Seoul"),
            New Win32TimeZone(235, "Tokyo Standard Time", "Osaka, Sapporo, Tokyo", "Asia/Tokyo"),
            New Win32TimeZone(240, "Yakutsk Standard Time", "Yakutsk", "Asia/Yakutsk"),
            New Win32TimeZone(245, "AUS Central Standard Time", "Darwin", "Australia/Darwin"),
            New Win32TimeZone(250, "Cen. Australia Standard Time", "Adelaide", "Australia/Adelaide"),
            New Win32TimeZone(255, "AUS Eastern Standard Time", "Canberra, Melbourne, Sydney", "Australia/Sydney"),
            New Win32TimeZone(260, "E. Australia Standard Time", "Brisbane", "Australia/Brisbane"),
            New Win32TimeZone(265, "Tasmania Standard Time", "Hobart", "Australia/Hobart"),
            New Win32TimeZone(270, "Vladivostok Standard Time", "Vladivostok", "Asia/Vladivostok"),
            New Win32TimeZone(275, "West Pacific Standard Time", "Guam, Port Moresby", "Pacific/Port_Moresby"),
            New Win32TimeZone(280, "Central Pacific Standard Time", "Magadan, Solomon Is., New Caledonia", "Pacific/Guadalcanal"),
            New Win32TimeZone(285, "Fiji Standard Time", "Fiji, Kamchatka, Marshall Is.", "Pacific/Fiji"),
            New Win32TimeZone(290, "New Zealand Standard Time", "Auckland, Wellington", "Pacific/Auckland"),
            New Win32TimeZone(300, "Tonga Standard Time", "Nuku'alofa", "Pacific/Tongatapu")
        }
    End Function

    ''' <summary>
    ''' The zones' iCalendar rules by index (TimeZones.xml, built into the library), as the application keeps
    ''' them in Application("xmlTimeZones").
    ''' </summary>
    Public Shared Function GetXmlTimeZones() As Xml.XmlDocument
        ' Each call builds and parses a fresh document. Changes made to one returned document
        ' therefore never appear in another.
        Dim doc As New Xml.XmlDocument
        ' The name has to match the embedded resource's manifest name exactly. When nothing
        ' matches, the stream is Nothing and the Load below throws, so a missing resource shows up
        ' as an exception rather than an empty document.
        Using s As IO.Stream = GetType(TimeZones).Assembly.GetManifestResourceStream("TimeZones.xml")
            ' Load reads the whole stream into memory before Using disposes it. Badly formed XML
            ' throws XmlException from here, and Using still closes the stream on that path.
            doc.Load(s)
        End Using
        ' The document no longer depends on the stream, which is already closed, so the caller can
        ' keep it and read it for as long as needed.
        Return doc
    End Function

End Class

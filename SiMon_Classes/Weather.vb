' Fetches a forecast from the OpenWeatherMap forecast API as XML and turns each forecast period
' into a WeatherDetails object of display-ready strings. GetWeather downloads and screens the
' response, and GetWeatherInfo maps every <time> element. The helpers DayOfTheWeek and
' WeatherIconPath derive the weekday name and the icon path from that same element. Through
' GetWeather, any failure, from the download to a missing element in one period, ends in an empty
' list rather than an exception. The WeatherCodes enum pairs numeric condition codes with German
' display texts held in Description attributes.
Imports <xmlns:weather="http://www.yr.no/ns/weatherdata">
Imports System.Globalization

Public Class Weather
    ''' <summary>
    ''' Holds one forecast period. Every value except RealDate is a string with its unit already
    ''' appended, such as "%", "°", "mps" or "hPa".
    ''' </summary>
    Public Class WeatherDetails
        Private m_Weather As String
        Public Property Weather() As String
            Get
                Return m_Weather
            End Get
            Set(ByVal value As String)
                m_Weather = value
            End Set
        End Property
        Private m_WeatherIcon As String
        Public Property WeatherIcon() As String
            Get
                Return m_WeatherIcon
            End Get
            Set(ByVal value As String)
                m_WeatherIcon = value
            End Set
        End Property
        Private m_WeatherDay As String
        Public Property WeatherDay() As String
            Get
                Return m_WeatherDay
            End Get
            Set(ByVal value As String)
                m_WeatherDay = value
            End Set
        End Property
        Private m_Temperature As String
        Public Property Temperature() As String
            Get
                Return m_Temperature
            End Get
            Set(ByVal value As String)
                m_Temperature = value
            End Set
        End Property
        Private m_MaxTemperature As String
        Public Property MaxTemperature() As String
            Get
                Return m_MaxTemperature
            End Get
            Set(ByVal value As String)
                m_MaxTemperature = value
            End Set
        End Property
        Private m_MinTemperature As String
        Public Property MinTemperature() As String
            Get
                Return m_MinTemperature
            End Get
            Set(ByVal value As String)
                m_MinTemperature = value
            End Set
        End Property

        Private m_WindDirection As String
        Public Property WindDirection() As String
            Get
                Return m_WindDirection
            End Get
            Set(ByVal value As String)
                m_WindDirection = value
            End Set
        End Property

        Private m_WindSpeed As String
        Public Property WindSpeed() As String
            Get
                Return m_WindSpeed
            End Get
            Set(ByVal value As String)
                m_WindSpeed = value
            End Set
        End Property
        Private m_Humidity As String
        Public Property Humidity() As String
            Get
                Return m_Humidity
            End Get
            Set(ByVal value As String)
                m_Humidity = value
            End Set
        End Property
        Private m_Pressure As String
        Public Property Pressure() As String
            Get
                Return m_Pressure
            End Get
            Set(ByVal value As String)
                m_Pressure = value
            End Set
        End Property
        ''' <summary>
        ''' The only typed value: the period's start time, parsed from the from attribute.
        ''' </summary>
        Private m_RealDate As Date
        Public Property RealDate() As Date
            Get
                Return m_RealDate
            End Get
            Set(ByVal value As Date)
                m_RealDate = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Codes are grouped by hundreds: 2xx thunderstorms, 3xx drizzle, 5xx rain, 6xx snow, 7xx haze,
    ''' smoke, sand and fog, 800 clear sky, 801 to 804 clouds, and 9xx extreme weather and wind
    ''' strengths. Enum member names must be unique, so codes that share a text, such as 502 and 503
    ''' or 802 and 803, have a numbered second member.
    ''' </summary>
    Private Enum WeatherCodes
        <ComponentModel.Description("Gewitter mit leichtem Regen")>
        GewitterMitLeichtemRegen = 200
        <ComponentModel.Description("Gewitter mit Regen")>
        GewitterMitRegen = 201
        <ComponentModel.Description("Gewitter mit starkem Regen")>
        GewitterMitStarkemRegen = 202
        <ComponentModel.Description("Leichte Gewitter")>
        LeichteGewitter = 210
        <ComponentModel.Description("Gewitter")>
        Gewitter = 211
        <ComponentModel.Description("Schwere Gewitter")>
        SchwereGewitter = 212
        <ComponentModel.Description("Einige Gewitter")>
        EinigeGewitter = 221
        <ComponentModel.Description("Gewitter mit leichtem Nieselregen")>
        GewitterMitLeichtemNieselregen = 230
        <ComponentModel.Description("Gewitter mit Nieselregen")>
        GewitterMitNieselregen = 231
        <ComponentModel.Description("Gewitter mit starkem Nieselregen")>
        GewitterMitStarkemNieselregen = 232
        <ComponentModel.Description("Leichtes Nieseln")>
        LeichtesNieseln = 300
        <ComponentModel.Description("Nieseln")>
        Nieseln = 301
        <ComponentModel.Description("Starkes Nieseln")>
        StarkesNieseln = 302
        <ComponentModel.Description("Leichter Nieselregen")>
        LeichterNieselregen = 310
        <ComponentModel.Description("Nieselregen")>
        Nieselregen = 311
        <ComponentModel.Description("Starker Nieselregen")>
        StarkerNieselregen = 312
        <ComponentModel.Description("Nieselschauer")>
        Nieselschauer = 321
        <ComponentModel.Description("Leichter Regen")>
        LeichterRegen = 500
        <ComponentModel.Description("Mäßiger Regen")>
        MaessigerRegen = 501
        <ComponentModel.Description("Sehr starker Regen")>
        SehrStarkerRegen = 502
        <ComponentModel.Description("Sehr starker Regen")>
        SehrStarkerRegen2 = 503
        <ComponentModel.Description("Starkregen")>
        Starkregen = 504
        <ComponentModel.Description("Eisregen")>
        Eisregen = 511
        <ComponentModel.Description("Leichte Regenschauer")>
        LeichteRegenschauer = 520
        <ComponentModel.Description("Regenschauer")>
        Regenschauer = 521
        <ComponentModel.Description("Heftige Regenschauer")>
        HeftigeRegenschauer = 522
        <ComponentModel.Description("Mäßiger Schnee")>
        MaessigerSchnee = 600
        <ComponentModel.Description("Schnee")>
        Schnee = 601
        <ComponentModel.Description("Heftiger Schneefall")>
        HeftigerSchneefall = 602
        <ComponentModel.Description("Graupel")>
        Graupel = 611
        <ComponentModel.Description("Schneeschauer")>
        Schneeschauer = 621
        <ComponentModel.Description("Trüb")>
        Trueb = 701
        <ComponentModel.Description("Rauch")>
        Rauch = 711
        <ComponentModel.Description("Dunst")>
        Dunst = 721
        <ComponentModel.Description("Sand")>
        Sand = 731
        <ComponentModel.Description("Nebel")>
        Nebel = 741
        <ComponentModel.Description("Klarer Himmel")>
        KlarerHimmel = 800
        <ComponentModel.Description("Ein paar Wolken")>
        EinPaarWolken = 801
        <ComponentModel.Description("Überwiegend Bewölkt")>
        UeberwiegendBewoelkt = 802
        <ComponentModel.Description("Überwiegend Bewölkt")>
        UeberwiegendBewoelkt2 = 803
        <ComponentModel.Description("Wolkenbedeckt")>
        Wolkenbedeckt = 804
        <ComponentModel.Description("Tornado")>
        Tornado = 900
        <ComponentModel.Description("Tropensturm")>
        Tropensturm = 901
        <ComponentModel.Description("Hurrikan")>
        Hurrikan = 902
        <ComponentModel.Description("Kalt")>
        Kalt = 903
        <ComponentModel.Description("Heiß")>
        Heiss = 904
        <ComponentModel.Description("Windig")>
        Windig = 905
        <ComponentModel.Description("Hagel")>
        Hagel = 906
        <ComponentModel.Description("Setzend / Einstellend")>
        Einstellung = 950
        <ComponentModel.Description("Windstille")>
        Windstille = 951
        <ComponentModel.Description("Leichte Brise")>
        LeichteBrise = 952
        <ComponentModel.Description("Milde Brise")>
        MildeBrise = 953
        <ComponentModel.Description("Mäßige Brise")>
        MaessigeBrise = 954
        <ComponentModel.Description("Frische Brise")>
        FrischeBrise = 955
        <ComponentModel.Description("Starke Brise")>
        StarkeBrise = 956
        <ComponentModel.Description("Hochwind, annähender Sturm")>
        HochwindAnnaehernderSturm = 957
        <ComponentModel.Description("Sturm")>
        Sturm = 958
        <ComponentModel.Description("Schwerer Sturm")>
        SchwererSturm = 959
        <ComponentModel.Description("Gewitter")>
        Gewitter2 = 960
        <ComponentModel.Description("Heftiges Gewitter")>
        HeftigesGewitter = 961
        <ComponentModel.Description("Orkan")>
        Orkan = 962
    End Enum

    Public Shared Function GetWeather(ByVal latitude As String, ByVal longitude As String) As List(Of WeatherDetails)
        ' mode=xml makes the response loadable by XmlDocument. units=metric returns Celsius and
        ' metres per second, which match the "°" and "mps" suffixes added in GetWeatherInfo.
        ' Latitude and longitude are inserted exactly as given.
        Dim URI As String = String.Format("http://api.openweathermap.org/data/2.5/forecast?lat=" & latitude & "&lon=" & longitude & "&mode=xml&units=metric&APPID=YOUR_OPENWEATHERMAP_APPID")
        Try
            Dim xDoc As New Xml.XmlDocument
            ' XmlDocument.Load with a URL performs the HTTP request itself. Network, HTTP and
            ' parse errors all land in the Catch and give an empty list.
            xDoc.Load(URI)
            Dim sXml As String = xDoc.InnerXml
            ' The response counts as an error reply only when its text contains both "message" and
            ' "cod"; in that case an empty list is returned without parsing.
            If (Not sXml.Contains("message") OrElse Not sXml.Contains("cod")) Then
                ' The text is parsed again into an XElement so the LINQ to XML query in
                ' GetWeatherInfo can run on it.
                Dim xEl As XElement = XElement.Load(New IO.StringReader(sXml))
                Return GetWeatherInfo(xEl)
            Else
                Return New List(Of WeatherDetails)
            End If
        Catch ex As Exception
            Return New List(Of WeatherDetails)
        End Try
    End Function

    Public Shared Function GetWeatherInfo(ByVal xEl As XElement) As List(Of WeatherDetails)
        ' Descendants finds <time> elements at any depth, and every child and attribute read here
        ' must exist. A missing one throws NullReferenceException; through GetWeather that empties
        ' the whole result. Temperatures are parsed with the en-US culture, so '.' is the decimal
        ' separator, rounded to two places, and then turned back into text with the current
        ' culture. For example, max="12.3456" becomes "12.35°", or "12,35°" under a German
        ' culture. Weather holds the raw symbol number, not a description.
        Dim weatherResult = From el In xEl.Descendants("time")
                            Select New WeatherDetails With {
                                .Humidity = el.Element("humidity").Attribute("value").Value & "%",
                                .MaxTemperature = Math.Round(Convert.ToDouble(el.Element("temperature").Attribute("max").Value, CultureInfo.GetCultureInfo("en-us")), 2) & "°",
                                .MinTemperature = Math.Round(Convert.ToDouble(el.Element("temperature").Attribute("min").Value, CultureInfo.GetCultureInfo("en-us")), 2) & "°",
                                .Weather = el.Element("symbol").Attribute("number").Value,
                                .WeatherDay = DayOfTheWeek(el),
                                .WeatherIcon = WeatherIconPath(el),
                                .WindDirection = el.Element("windDirection").Attribute("code").Value,
                                .WindSpeed = el.Element("windSpeed").Attribute("mps").Value & "mps",
                                .Pressure = el.Element("pressure").Attribute("value").Value & "hPa",
                                .RealDate = Convert.ToDateTime(el.@from)
                    }
        Return weatherResult.ToList
    End Function
    Private Shared Function DayOfTheWeek(ByVal el As XElement) As String
        ' DayOfWeek.ToString returns the English member name, such as "Monday", whatever the
        ' current culture. The from attribute is parsed again here, just as it is for RealDate.
        Dim WeatherDay As DayOfWeek = Convert.ToDateTime(el.Attribute("from").Value).DayOfWeek
        Return WeatherDay.ToString()
    End Function

    Private Shared Function WeatherIconPath(ByVal el As XElement) As String
        Dim WeatherMomentTime = el.Element("symbol").Attribute("var").Value
        Dim WeatherCode As String = el.Element("symbol").Attribute("number").Value
        ' Uses the third character of the symbol's var attribute as the suffix. For number "500"
        ' and var "10d", the path is WeatherIcons/500d.png. A var shorter than three characters
        ' throws IndexOutOfRangeException, which through GetWeather gives an empty list.
        Dim WeatherMomentChar As String = WeatherMomentTime(2).ToString()
        Return String.Format("WeatherIcons/{0}{1}.png", WeatherCode, WeatherMomentChar)
    End Function

End Class

' Downloads an RSS weather feed, saves a copy, and builds one spoken sentence from the first
' item's title and the yweather condition and forecast attributes. On Error Resume Next skips any
' failing statement, so a missing element drops only its clause. A failed download makes every
' later step fail, and the empty starting string is returned.
Imports System.IO
Imports System.Net
Imports System.Xml


Namespace TorreRio
Module modRSS_Reader

    Function ftnGetWeatherRSS(ByVal rssURL As String) As String

        On Error Resume Next

        Dim strWeatherSpeech = ""

        Dim req As WebRequest = WebRequest.Create(rssURL)
        Dim resp As WebResponse = req.GetResponse()
        Dim stream As Stream = resp.GetResponseStream()
        Dim doc As New XmlDocument()
        ' Stops the loader from fetching external DTDs or entities that the feed refers to.
        doc.XmlResolver = Nothing
        doc.Load(stream)
        stream.Close()
        resp.Close()
        ' Overwrites weather.xml in the current working directory on each call.
        doc.Save("weather.xml")
        Dim nodes As XmlNodeList = doc.SelectNodes("rss/channel/item")

        strWeatherSpeech = nodes.Item(0).SelectSingleNode("title").InnerText & ".  "
        strWeatherSpeech = strWeatherSpeech _
            & " Present conditions are " _
            & doc.GetElementsByTagName("yweather:condition").Item(0).Attributes.GetNamedItem("text").Value & ",  "
        strWeatherSpeech = strWeatherSpeech _
            & " with a temperature of " _
            & doc.GetElementsByTagName("yweather:condition").Item(0).Attributes.GetNamedItem("temp").Value & " degrees,  "
        strWeatherSpeech = strWeatherSpeech _
            & " and a high of   " _
            & doc.GetElementsByTagName("yweather:forecast").Item(0).Attributes.GetNamedItem("high").Value & " degrees today.  "
        strWeatherSpeech = strWeatherSpeech _
            & " Tomorrow will be  " _
            & doc.GetElementsByTagName("yweather:forecast").Item(1).Attributes.GetNamedItem("text").Value & ",  "
        strWeatherSpeech = strWeatherSpeech _
            & " with an expected high of   " _
            & doc.GetElementsByTagName("yweather:forecast").Item(1).Attributes.GetNamedItem("high").Value & " degrees.  "

        Return strWeatherSpeech

    End Function

End Module
End Namespace

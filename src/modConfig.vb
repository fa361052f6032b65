' Loads Config.xml from the user's roaming application data folder into a shared field and returns
' its LastCompanyFile value.
Imports System.Xml.Linq

Public Module modConfig
    Public xConfig As XDocument

    Public Const CONFIGDIR As String = "CalteZo\AllOrders\Config.xml"

    Public Function xGetLastCompanyFile() As String
        xConfig = XDocument.Load(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), CONFIGDIR))

        Return xConfig.Element("Config").Element("LastCompanyFile").Value
    End Function


End Module

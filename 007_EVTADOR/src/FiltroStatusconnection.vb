''' <summary>
''' Plain field holder made of three nullable triples; the Timestatus triple is typed Date? rather
''' than Integer?, so its fields hold date and time values.
''' </summary>
Public Class FiltroStatusconnection
  Public IiconAccountnumber As Integer?
  Public IiconAccountnumberI As Integer?
  Public IiconAccountnumberF As Integer?
  Public IiconStatusconnection As Integer?
  Public IiconStatusconnectionI As Integer?
  Public IiconStatusconnectionF As Integer?
  Public IiconTimestatus As Date?
  Public IiconTimestatusI As Date?
  Public IiconTimestatusF As Date?

End Class

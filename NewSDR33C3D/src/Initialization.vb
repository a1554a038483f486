Imports System.Globalization

''' <summary>
''' Formats the date of the SDR33 header, whose month is an English abbreviation ("14-Dec-26 19:51").
''' </summary>
Public Class Initialization
    Friend Shared ReadOnly dateFormat As IFormatProvider = CultureInfo.InvariantCulture.DateTimeFormat
End Class

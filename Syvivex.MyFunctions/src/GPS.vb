' Converts latitude or longitude text in decimal, degree-minute, degree-minute-second or packed
' notation to signed decimal degrees. It also measures the distance in meters between two points
' on a sphere of radius 6371 km. Both distance functions take Coordonnee values in degrees and
' pass them through ConvertirEnRadian before applying their formula. All members are Shared and
' keep no state.
Imports System.Globalization

Public Class GPS
    ''' <summary>
    ''' A point in decimal degrees; negative latitude is south and negative longitude is west,
    ''' matching the signs the parser produces.
    ''' </summary>
    Public Structure Coordonnee
        Public Latitude As Double
        Public Longitude As Double
    End Structure

    ''' <summary>
    ''' Converts each text on its own with the single-value overload; a text that cannot be read
    ''' gives 0 for that axis.
    ''' </summary>
    Public Overloads Shared Function ConvertirEnDegresDecimal(ByVal Latitude As String, ByVal Longitude As String) As Coordonnee
        Dim Coord As Coordonnee

        Coord.Latitude = ConvertirEnDegresDecimal(Latitude)
        Coord.Longitude = ConvertirEnDegresDecimal(Longitude)

        Return Coord
    End Function

    ''' <summary>
    ''' Reads one coordinate. Commas become dots, then the text is cut on °, ', ", spaces and the
    ''' letters N, S, E and W. The 1, 2 or 3 numeric pieces left are read as degrees, degrees and
    ''' minutes, or degrees, minutes and seconds. Empty input, any other piece count, or a piece
    ''' that does not parse leaves that part at 0.
    ''' </summary>
    Public Overloads Shared Function ConvertirEnDegresDecimal(ByVal Coordonnees As String) As Double
        'Exemples d'utilisation :
        'ConvertirEnDegresDecimal("")                       = 0
        'ConvertirEnDegresDecimal("42,38406")               = 42.38406
        'ConvertirEnDegresDecimal("3,51306")                = 3.51306
        '
        'ConvertirEnDegresDecimal("42°22'10.6"" N")         = 42.369611
        'ConvertirEnDegresDecimal("042°22'10.6"" N")        = 42.369611
        'ConvertirEnDegresDecimal("42°22'10.6""N")          = 42.369611
        'ConvertirEnDegresDecimal("42°22'10.6"" S")         = 42.369611 AVEC un signe NEGATIF = -42.369611
        'ConvertirEnDegresDecimal("42°22'10.6"" E")         = 42.369611
        'ConvertirEnDegresDecimal("42°22'10.6"" W")         = 42.369611 AVEC un signe NEGATIF = -42.369611
        '
        'ConvertirEnDegresDecimal("42°22'10.60 N")          = 42.369611
        'ConvertirEnDegresDecimal("042°22'10.60 N")         = 42.369611
        'ConvertirEnDegresDecimal("42°22'10.60N")           = 42.369611
        'ConvertirEnDegresDecimal("42°22'10.60 S")          = 42.369611 AVEC un signe NEGATIF = -42.369611
        'ConvertirEnDegresDecimal("42°22'10.60 E")          = 42.369611
        'ConvertirEnDegresDecimal("42°22'10.60 W")          = 42.369611 AVEC un signe NEGATIF = -42.369611
        '
        'ConvertirEnDegresDecimal("42°22'10"" N")           = 42.369444
        'ConvertirEnDegresDecimal("042°22'10"" N")          = 42.369444
        'ConvertirEnDegresDecimal("42°22'10""N")            = 42.369444
        'ConvertirEnDegresDecimal("42°22'10"" S")           = 42.369444 AVEC un signe NEGATIF = -42.369444
        'ConvertirEnDegresDecimal("42°22'10"" E")           = 42.369444
        'ConvertirEnDegresDecimal("42°22'10"" W")           = 42.369444 AVEC un signe NEGATIF = -42.369444
        '
        'ConvertirEnDegresDecimal("42°22'10.6 N")           = 42.369611
        'ConvertirEnDegresDecimal("042°22'10.6 N")          = 42.369611
        'ConvertirEnDegresDecimal("42°22'10.6N")            = 42.369611
        'ConvertirEnDegresDecimal("42°22'10.6 S")           = 42.369611 AVEC un signe NEGATIF = -42.369611
        'ConvertirEnDegresDecimal("42°22'10.6 E")           = 42.369611
        'ConvertirEnDegresDecimal("42°22'10.6 W")           = 42.369611 AVEC un signe NEGATIF = -42.369611
        '
        'ConvertirEnDegresDecimal("42°22.177' N")           = 42.369616
        'ConvertirEnDegresDecimal("042°22.177' N")          = 42.369616
        'ConvertirEnDegresDecimal("42°22.177'N")            = 42.369616
        'ConvertirEnDegresDecimal("42°22.177' S")           = 42.369616 AVEC un signe NEGATIF = -42.369616
        'ConvertirEnDegresDecimal("42°22.177' E")           = 42.369616
        'ConvertirEnDegresDecimal("42°22.177' W")           = 42.369616 AVEC un signe NEGATIF = -42.369616
        '
        'ConvertirEnDegresDecimal("42 N")                   = 42
        'ConvertirEnDegresDecimal("042 N")                  = 42
        'ConvertirEnDegresDecimal("42N")                    = 42
        'ConvertirEnDegresDecimal("42 S")                   = 42 AVEC un signe NEGATIF = -42
        'ConvertirEnDegresDecimal("42 E")                   = 42
        'ConvertirEnDegresDecimal("42 W")                   = 42 AVEC un signe NEGATIF = -42
        '
        'ConvertirEnDegresDecimal("1.2345")                 = 1.2345
        'ConvertirEnDegresDecimal("+1.2345")                = 1.2345
        'ConvertirEnDegresDecimal("-1.2345")                = -1.2345
        '
        'ConvertirEnDegresDecimal("+0°22'10.6"" E")         = 0.369611
        'ConvertirEnDegresDecimal("+0°22'10.60 E")          = 0.369611
        'ConvertirEnDegresDecimal("+0°22'10"" E")           = 0.369444
        'ConvertirEnDegresDecimal("+0°22'10.6 E")           = 0.369611
        'ConvertirEnDegresDecimal("+0°22.177' E")           = 0.369616
        'ConvertirEnDegresDecimal("-1.2345")                = -1.2345
        '
        'ConvertirEnDegresDecimal("+42°22'10.6"" N")        = 42.369611
        'ConvertirEnDegresDecimal("+42°22'10.60 N")         = 42.369611
        'ConvertirEnDegresDecimal("+42°22'10"" N")          = 42.369444
        'ConvertirEnDegresDecimal("+42°22'10.6 N")          = 42.369611
        'ConvertirEnDegresDecimal("+42°22.177' N")          = 42.369616
        'ConvertirEnDegresDecimal("+42 N")                  = 42
        'ConvertirEnDegresDecimal("-42°22'10.6 S")          = -42.369611
        '
        'ConvertirEnDegresDecimal("-0°22'10.6"" W")         = -0.369611
        'ConvertirEnDegresDecimal("-0°22'10.60 W")          = -0.369611
        'ConvertirEnDegresDecimal("-0°22'10"" W")           = -0.369444
        'ConvertirEnDegresDecimal("-0°22'10.6 W")           = -0.369611
        'ConvertirEnDegresDecimal("-0°22.177' W")           = -0.369616


        Dim CoordonneesTemp() As String
        Dim DegresDecimal As Double = 0
        ' 1 when the text starts with + or -, which moves the point-position test of the
        ' single-piece case one character further.
        Dim DecalageSigne As Integer
        Dim Minutes As Double = 0
        Dim Secondes As Double = 0
        Dim SigneNegatif As Boolean

        SigneNegatif = False

        If Coordonnees.Length <> 0 Then
            ' Symbols and letters only separate pieces: "42°22'10.6"" S" leaves 42, 22 and 10.6,
            ' and the S is read below from the original text.
            CoordonneesTemp = Coordonnees.Replace(","c, "."c).Split({"°"c, "'"c, """"c, " "c, "N"c, "S"c, "E"c, "W"c}, StringSplitOptions.RemoveEmptyEntries)

            ' An explicit sign wins: the hemisphere letter is then not looked at, so "-42 S" stays
            ' -42.
            If Coordonnees(0) = "+"c OrElse Coordonnees(0) = "-"c Then
                DecalageSigne = 1
            Else
                DecalageSigne = 0
                ' IndexOfAny scans the original text, so the S or W may sit before or after the
                ' numbers.
                If Coordonnees.IndexOfAny({"S"c, "W"c}) <> -1 Then
                    SigneNegatif = True
                Else
                    SigneNegatif = False
                End If
            End If

            Select Case CoordonneesTemp.Length
                Case 1
                    Dim IndexPoint As Integer
                    IndexPoint = CoordonneesTemp(0).IndexOf("."c)
                    ' A piece with no point, or whose point is at index 3 or earlier (4 after a
                    ' sign), is plain degrees: "42.38406" has its point at 2. Otherwise it is
                    ' packed degrees and minutes: in "4222.177" the point is at 4, so "42" is
                    ' degrees and "22.177" minutes, giving 42 + 22.177/60 = 42.369616.
                    If IndexPoint <= 3 + DecalageSigne Then
                        Double.TryParse(CoordonneesTemp(0), NumberStyles.Float, CultureInfo.InvariantCulture, DegresDecimal)
                    Else
                        ' Degrees are all characters up to two before the point.
                        ' NumberStyles.Integer still accepts a leading sign, so "-4222.177" gives
                        ' -42 here.
                        Double.TryParse(CoordonneesTemp(0).Substring(0, IndexPoint - 2), NumberStyles.Integer, CultureInfo.InvariantCulture, DegresDecimal)
                        Double.TryParse(CoordonneesTemp(0).Substring(IndexPoint - 2), NumberStyles.Float, CultureInfo.InvariantCulture, Minutes)
                    End If
                Case 2
                    Double.TryParse(CoordonneesTemp(0), NumberStyles.Float, CultureInfo.InvariantCulture, DegresDecimal)
                    Double.TryParse(CoordonneesTemp(1), NumberStyles.Float, CultureInfo.InvariantCulture, Minutes)
                Case 3
                    Double.TryParse(CoordonneesTemp(0), NumberStyles.Float, CultureInfo.InvariantCulture, DegresDecimal)
                    Double.TryParse(CoordonneesTemp(1), NumberStyles.Float, CultureInfo.InvariantCulture, Minutes)
                    Double.TryParse(CoordonneesTemp(2), NumberStyles.Float, CultureInfo.InvariantCulture, Secondes)
            End Select
            ' After a leading minus the degrees are already negative, so minutes and seconds are
            ' subtracted to move further from zero: "-0°22'10.6" gives 0 - 22/60 - 10.6/3600 =
            ' -0.369611. Otherwise they are added: 42 + 22/60 + 10.6/3600 = 42.369611.
            If Coordonnees(0) = "-"c Then
                DegresDecimal = DegresDecimal - (Minutes / 60) - (Secondes / 3600)
            Else
                DegresDecimal = DegresDecimal + (Minutes / 60) + (Secondes / 3600)
            End If

            ' Only ever True when no explicit sign was given, so the result is never negated
            ' twice.
            If SigneNegatif = True Then
                DegresDecimal = -DegresDecimal
            End If
        End If

        Return DegresDecimal
    End Function

    ''' <summary>
    ''' Great-circle distance in meters on a sphere of radius 6371 km. dlat and dlng are half the
    ''' latitude and longitude differences in radians, a is the squared half-chord, and c the
    ''' central angle from Atan2. Two points one degree of latitude apart on one meridian give c =
    ''' 0.0174533 and about 111195 m.
    ''' </summary>
    Public Overloads Shared Function CalculerDistanceHaversine(ByVal Point1 As Coordonnee, ByVal Point2 As Coordonnee) As Double
        'Formule de Haversine : http://fr.wikipedia.org/wiki/Formule_de_haversine
        Dim a As Double
        Dim c As Double
        Dim dlat As Double
        Dim dlng As Double
        Dim lat1 As Double
        Dim lat2 As Double

        lat1 = ConvertirEnRadian(Point1.Latitude)
        lat2 = ConvertirEnRadian(Point2.Latitude)

        dlat = ConvertirEnRadian(Point2.Latitude - Point1.Latitude) / 2
        dlng = ConvertirEnRadian(Point2.Longitude - Point1.Longitude) / 2

        a = Math.Sin(dlat) * Math.Sin(dlat) + Math.Cos(lat1) * Math.Cos(lat2) * Math.Sin(dlng) * Math.Sin(dlng)
        c = 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a))

        Return 6371 * 1000 * c
    End Function

    ''' <summary>
    ''' Flat approximation of the same distance in meters. The longitude gap is scaled by the cosine
    ''' of the mean latitude, then combined with the latitude gap by Pythagoras. It is close to the
    ''' haversine result for short distances and drifts from it as points get farther apart.
    ''' </summary>
    Public Overloads Shared Function CalculerDistancePythagore(ByVal Point1 As Coordonnee, ByVal Point2 As Coordonnee) As Double
        'Formule Pythagoricienne : http://fr.wikipedia.org/wiki/Distance_orthodromique
        Dim lat1 As Double
        Dim lat2 As Double
        Dim lon1 As Double
        Dim lon2 As Double
        Dim x As Double
        Dim y As Double

        lat1 = ConvertirEnRadian(Point1.Latitude)
        lon1 = ConvertirEnRadian(Point1.Longitude)
        lat2 = ConvertirEnRadian(Point2.Latitude)
        lon2 = ConvertirEnRadian(Point2.Longitude)

        ' At a mean latitude of 60, one degree of longitude gives x = 0.0174533 * 0.5, so the
        ' result is about 55600 m.
        x = (lon2 - lon1) * Math.Cos((lat1 + lat2) / 2)
        y = (lat2 - lat1)
        Return Math.Sqrt((x ^ 2) + (y ^ 2)) * (6371 * 1000)
    End Function

    ''' <summary>
    ''' Degrees to radians: 180 gives π and 90 gives π/2.
    ''' </summary>
    Private Shared Function ConvertirEnRadian(ByVal Valeur As Double) As Double
        Return (Math.PI / 180) * Valeur
    End Function
End Class

' Computes the Sun's position and the times of sunrise, solar noon and sunset for a place and day,
' packaged as a host module whose load and unload steps do no work. The public Get methods turn a
' date into a Julian century and a TimeZoneInfo into whole standard-offset hours. They then call a
' chain of noon, hour-angle and elevation functions that all rest on the same orbital terms: mean
' longitude, anomaly, eccentricity and obliquity. Times come back as fractions of a day, and
' GetDateTime turns them into Date values. Most numeric steps catch, log and return the type's
' default, so failures surface as 0 or Nothing instead of being thrown.
Option Explicit On
Option Strict On
Option Infer Off

Imports SiMon_Classes

Public Class SolarInfoModule
	Inherits SiMonModuleBase
	''' <summary>
	''' Passes the cache to the base module and fixes the identifier and display name that the host
	''' sees for this module.
	''' </summary>
	Sub New(cacheinstance As clsCacheBase)
		MyBase.New(cacheinstance)
		Me.ModuleID = SiMonModuleID.SolarInfo
		Me.SystemName = "[SOLARINFO]"
	End Sub
	Public Overrides Property ModuleID As SiMonModuleID
	Public Overrides Property SystemName As String

	Private Sub CopiedLoad()

	End Sub

	Private Sub CopiedUnLoad()

	End Sub

#Region "References"
	'Jean Meeus. Astronomical Algorithms. Willmann-Bell, Richmond, 1st edition, 1991.
	'ISBN-10:0943396352 | 
	'ISBN-13:9780943396354
	'http://www.ptb.de/cms/fachabteilungen/abt4/fb-44/ag-442/realisation-der-zeitskala/was-zeit-anzeigt.html
	'http://www.ptb.de/cms/fachabteilungen/abt4/fb-44/ag-442/astronomical-data.html
#End Region

#Region "Sun Equations"
	''' <summary>
	''' Returns the local clock time of sunrise on the date of day, or Nothing when no sunrise
	''' exists or a step fails. Longitude is in degrees, east positive, because CalcNoon moves noon
	''' four minutes earlier per degree.
	''' </summary>
	Public Function GetSunrise(ByVal day As Date, ByVal longitude As Double, ByVal latitude As Double, Optional ByVal timezone As TimeZoneInfo = Nothing) As Date?
		Try
			' ########## INIT VARIABLES ##########
			Dim actual As Date = New Date(day.Year, day.Month, day.Day)
			' The time of day is dropped, so the orbital terms are taken at midnight of the date
			' and used for the whole day.
			Dim julianDay As Double = Me.JulianDay(actual, 0)
			Dim julianCentury As Double = Me.JulianCentury(julianDay)
			' Only the whole hours of the zone's base offset, without daylight saving or extra
			' minutes; GetDateTime adds those back.
			Dim tmpTimeZone As Integer = CalculateTimeZone(timezone)

			' When the Sun never reaches the sunrise altitude that day, the day fraction is NaN,
			' and GetDateTime returns Nothing for it.
			Return GetDateTime(CalcSunrise(julianCentury, longitude, latitude, tmpTimeZone), actual, timezone)

		Catch ex As Exception
			LogError(ex)
		End Try
	End Function
	''' <summary>
	''' Same path as GetSunrise, but it adds the sunrise hour angle to noon instead of subtracting
	''' it.
	''' </summary>
	Public Function GetSunset(ByVal day As Date, ByVal longitude As Double, ByVal latitude As Double, Optional ByVal timezone As TimeZoneInfo = Nothing) As Date?
		Try
			' ########## INIT VARIABLES ##########
			Dim actual As Date = New Date(day.Year, day.Month, day.Day)
			Dim julianDay As Double = Me.JulianDay(actual, 0)
			Dim julianCentury As Double = Me.JulianCentury(julianDay)
			Dim tmpTimeZone As Integer = CalculateTimeZone(timezone)

			Return GetDateTime(CalcSunset(julianCentury, longitude, latitude, tmpTimeZone), actual, timezone)

		Catch ex As Exception
			LogError(ex)
		End Try
	End Function
	''' <summary>
	''' Returns the clock time at which the Sun crosses the meridian, from longitude and the
	''' equation of time alone.
	''' </summary>
	Public Function GetNoon(ByVal day As Date, ByVal longitude As Double, ByVal latitude As Double, Optional ByVal timezone As TimeZoneInfo = Nothing) As Date?
		Try
			' ########## INIT VARIABLES ##########
			Dim actual As Date = New Date(day.Year, day.Month, day.Day)
			Dim julianDay As Double = Me.JulianDay(actual, 0)
			Dim julianCentury As Double = Me.JulianCentury(julianDay)
			Dim tmpTimeZone As Integer = CalculateTimeZone(timezone)

			Return GetDateTime(CalcNoon(julianCentury, longitude, tmpTimeZone), actual, timezone)

		Catch ex As Exception
			LogError(ex)
		End Try
	End Function
	''' <summary>
	''' Returns the refraction-corrected elevation in degrees for the clock reading in time. The
	''' Julian century is taken from that reading as given.
	''' </summary>
	Public Function GetSunHeight(ByVal time As Date, ByVal longitude As Double, ByVal latitude As Double, Optional ByVal timezone As TimeZoneInfo = Nothing) As Double
		Try
			' ########## INIT VARIABLES ##########
			Dim julianDay As Double = Me.JulianDay(time, 0)
			Dim julianCentury As Double = Me.JulianCentury(julianDay)
			Dim tmpTimeZone As Integer = CalculateTimeZone(timezone)

			Dim tz As TimeZoneInfo = If(timezone, TimeZoneInfo.Local)
			' Removes any daylight-saving shift so the clock reading matches the whole-hour
			' standard offset. Example: base +1 h, summer offset +2 h, so 60 − 120 = −60 minutes,
			' and 14:00 becomes 13:00.
			Dim stdTime As Date = time.AddMinutes(tmpTimeZone * 60 - tz.GetUtcOffset(time).TotalMinutes)

			Return CorrSolarElevation(stdTime, julianCentury, longitude, latitude, tmpTimeZone)
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function
	''' <summary>
	''' Returns the azimuth in degrees measured clockwise from north, so east is 90, south 180 and
	''' west 270.
	''' </summary>
	Public Function GetSunDirection(ByVal time As Date, ByVal longitude As Double, ByVal latitude As Double, Optional ByVal timezone As TimeZoneInfo = Nothing) As Double
		Try
			' ########## INIT VARIABLES ##########
			Dim julianDay As Double = Me.JulianDay(time, 0)
			Dim julianCentury As Double = Me.JulianCentury(julianDay)
			Dim tmpTimeZone As Integer = CalculateTimeZone(timezone)

			Dim tz As TimeZoneInfo = If(timezone, TimeZoneInfo.Local)
			' The same daylight-saving removal as in GetSunHeight; it must happen before
			' TrueSolarTime subtracts the whole-hour offset.
			Dim stdTime As Date = time.AddMinutes(tmpTimeZone * 60 - tz.GetUtcOffset(time).TotalMinutes)

			Return SolarAzimuthAngle(stdTime, julianCentury, longitude, latitude, tmpTimeZone)
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function
	''' <summary>
	''' Result is a fraction of the local standard day. The Earth turns one degree in four minutes,
	''' so HA * 4 / 1440 turns the hour angle into a day fraction.
	''' </summary>
	Public Function CalcSunrise(ByVal julianCentury As Double, ByVal longitude As Double, ByVal latitude As Double, ByVal timezone As Integer) As Double
		Try
			Dim sunNoon As Double = CalcNoon(julianCentury, longitude, timezone)
			Dim HA As Double = HourAngleSunrise(julianCentury, latitude)

			' Example: noon 0.5 and HA 90° give 0.5 − 360/1440 = 0.25, which is 06:00.
			Return sunNoon - (HA * 4 / 1440)
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	''' <summary>
	''' Same as CalcSunrise with a zero offset, so the fraction refers to the UTC day.
	''' </summary>
	Public Function CalcSunriseUTC(ByVal julianCentury As Double, ByVal longitude As Double, ByVal latitude As Double) As Double
		Try
			Dim sunNoon As Double = CalcNoonUTC(julianCentury, longitude)
			Dim HA As Double = HourAngleSunrise(julianCentury, latitude)

			Return sunNoon - (HA * 4 / 1440)
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function CalcSunset(ByVal julianCentury As Double, ByVal longitude As Double, ByVal latitude As Double, ByVal timezone As Integer) As Double
		Try
			Dim sunNoon As Double = CalcNoon(julianCentury, longitude, timezone)
			Dim HA As Double = HourAngleSunrise(julianCentury, latitude)
			' The sunrise hour angle is reused because sunset lies the same angle after noon.
			Return sunNoon + (HA * 4 / 1440)
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function CalcSunsetUTC(ByVal julianCentury As Double, ByVal longitude As Double, ByVal latitude As Double) As Double
		Try
			Dim sunNoon As Double = CalcNoonUTC(julianCentury, longitude)
			Dim HA As Double = HourAngleSunrise(julianCentury, latitude)
			Return sunNoon + (HA * 4 / 1440)
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function CalcNoon(ByVal julianCentury As Double, ByVal longitude As Double, ByVal timezone As Integer) As Double
		Try
			Dim eqTime As Double = EquationOfTime(julianCentury)
			' All terms are in minutes and divided by 1440 into a day fraction. Example: longitude
			' 15, offset 1 and eqTime 0 give (720 − 60 + 60) / 1440 = 0.5, which is 12:00.
			Return (720 - (4 * longitude) - eqTime + (timezone * 60)) / 1440
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function CalcNoonUTC(ByVal julianCentury As Double, ByVal longitude As Double) As Double
		Try
			Dim eqTime As Double = EquationOfTime(julianCentury)
			' Without the offset term, longitude 0 and eqTime 0 give exactly 0.5, which is 12:00
			' UTC.
			Return (720 - (4 * longitude) - eqTime) / 1440
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function SolarAzimuthAngle(ByVal time As Date, ByVal julianCentury As Double, ByVal longitude As Double, ByVal latitude As Double, ByVal timezone As Integer) As Double
		Dim SolarAzimuthAngleVar As Double = 0
		Try
			Dim HA As Double = HourAngle(time, julianCentury, longitude, timezone)
			Dim SZA As Double = SolarZenithAngle(time, julianCentury, longitude, latitude, timezone)
			Dim SDEC As Double = SunDecline(julianCentury)

			' # NOTA: HA > 0 es para la tarde, HA < 0 para la mañana
			If HA > 0 Then
				' Example, afternoon: an arccos of 90° gives (90 + 180) Mod 360 = 270, which is
				' west.
				SolarAzimuthAngleVar = (RadToDegree(Math.Acos(((Math.Sin(DegreeToRad(latitude)) * Math.Cos(DegreeToRad(SZA))) - Math.Sin(DegreeToRad(SDEC))) / (Math.Cos(DegreeToRad(latitude)) * Math.Sin(DegreeToRad(SZA))))) + 180) Mod 360
			Else
				' Example, morning: an arccos of 90° gives 540 − 90 = 450, and 450 Mod 360 = 90,
				' which is east. With the Sun on the meridian in the north, the arccos is 0, so
				' 540 Mod 360 = 180, which is south.
				SolarAzimuthAngleVar = (540 - RadToDegree(Math.Acos(((Math.Sin(DegreeToRad(latitude)) * Math.Cos(DegreeToRad(SZA))) - Math.Sin(DegreeToRad(SDEC))) / (Math.Cos(DegreeToRad(latitude)) * Math.Sin(DegreeToRad(SZA)))))) Mod 360
			End If
		Catch ex As Exception
			LogError(ex)
		End Try
		Return SolarAzimuthAngleVar
	End Function

	Public Function CorrSolarElevation(ByVal time As Date, ByVal julianCentury As Double, ByVal longitude As Double, ByVal latitude As Double, ByVal timezone As Integer) As Double
		Try
			' The zenith angle is computed twice, once here and once inside
			' ApprAtmosphericRefraction, because both take the same raw inputs.
			Dim SEA As Double = SolarElevationAngle(time, julianCentury, longitude, latitude, timezone)
			Dim AR As Double = ApprAtmosphericRefraction(time, julianCentury, longitude, latitude, timezone)
			Return SEA + AR
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function SolarElevationAngle(ByVal time As Date, ByVal julianCentury As Double, ByVal longitude As Double, ByVal latitude As Double, ByVal timezone As Integer) As Double
		Try
			Dim SZA As Double = SolarZenithAngle(time, julianCentury, longitude, latitude, timezone)
			Return 90 - SZA
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	''' <summary>
	''' Piecewise refraction estimate in arcseconds, chosen by the geometric elevation. Above 85° it
	''' is zero. From 5° to 85° a tangent series is used. Between −0.575° and 5° a polynomial is
	''' used, and below that a single tangent term.
	''' </summary>
	Public Function ApprAtmosphericRefraction(ByVal time As Date, ByVal julianCentury As Double, ByVal longitude As Double, ByVal latitude As Double, ByVal timezone As Integer) As Double
		Dim ApprAtmosphericRefractionVar As Double = 0

		Dim AR As Double = 0

		Try
			Dim SEA As Double = SolarElevationAngle(time, julianCentury, longitude, latitude, timezone)
			If SEA > 85 Then
				AR = 0
			Else
				If SEA > 5 Then
					' Example: SEA 10°, tan 0.17633, gives 329.49 − 12.77 + 0.50 = 317.2
					' arcseconds, which is about 0.088°.
					AR = 58.1 / Math.Tan(DegreeToRad(SEA)) - 0.07 / Math.Pow(Math.Tan(DegreeToRad(SEA)), 3) + 0.000086 / Math.Pow(Math.Tan(DegreeToRad(SEA)), 5)
				Else
					' SEA>-0.575
					If SEA > -0.575 Then
						' Horner form of a quartic in SEA. At SEA 0 it gives 1735 arcseconds,
						' about 0.48°.
						AR = 1735 + SEA * (-518.2 + SEA * (103.4 + SEA * (-12.79 + SEA * 0.711)))
					Else
						AR = -20.772 / Math.Tan(DegreeToRad(SEA))
					End If
				End If
			End If
			' Arcseconds to degrees, so the value can be added straight to the elevation.
			ApprAtmosphericRefractionVar = AR / 3600
		Catch ex As Exception
			LogError(ex)
		End Try
		Return ApprAtmosphericRefractionVar
	End Function

	Public Function SolarZenithAngle(ByVal time As Date, ByVal julianCentury As Double, ByVal longitude As Double, ByVal latitude As Double, ByVal timezone As Integer) As Double
		Dim SolarZenithAngleVar As Double = 0
		Try
			Dim SDEC As Double = SunDecline(julianCentury)
			Dim HA As Double = HourAngle(time, julianCentury, longitude, timezone)
			' Spherical cosine rule. Example: with latitude equal to declination and HA 0, the
			' argument is sin² + cos² = 1, so the zenith angle is 0.
			SolarZenithAngleVar = RadToDegree(Math.Acos(Math.Sin(DegreeToRad(latitude)) * Math.Sin(DegreeToRad(SDEC)) + Math.Cos(DegreeToRad(latitude)) * Math.Cos(DegreeToRad(SDEC)) * Math.Cos(DegreeToRad(HA))))
		Catch ex As Exception
			LogError(ex)
		End Try
		Return SolarZenithAngleVar
	End Function

	Public Function HourAngle(ByVal time As Date, ByVal julianCentury As Double, ByVal longitude As Double, ByVal timezone As Integer) As Double
		Try
			Dim TST As Double = TrueSolarTime(time, julianCentury, longitude, timezone)
			' Turns true solar minutes into degrees from the meridian. TST can be negative because
			' Mod keeps the dividend's sign. Example: TST 720 gives 0, TST 360 gives −90, and both
			' −360 and 1080 give +90.
			If (TST / 4) < 0 Then
				Return (TST / 4) + 180
			Else
				Return (TST / 4) - 180
			End If
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function TrueSolarTime(ByVal time As Date, ByVal julianCentury As Double, ByVal longitude As Double, ByVal timezone As Integer) As Double
		Try
			Dim EqOfTime As Double = EquationOfTime(julianCentury)
			Dim dayTime As Double = _CalculateDayTime(time)
			' Minutes after true solar midnight. Four minutes per degree of longitude and minus
			' the whole-hour offset bring the clock to solar time. VB Mod on Double keeps the
			' sign, so the result lies between −1440 and 1440.
			Return ((dayTime * 1440) + EqOfTime + (4 * longitude) - (60 * timezone)) Mod 1440
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function


	Private Function _CalculateDayTime(ByVal time As Date) As Double
		Try
			' Example: 18:00:00 gives 0.75. Milliseconds are ignored.
			Return (time.Hour / 24) + ((time.Minute / 60) / 24) + (((time.Second / 60) / 60) / 24)
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function HourAngleSunrise(ByVal julianCentury As Double, ByVal latitude As Double) As Double
		Try
			Dim SDEC As Double = SunDecline(julianCentury)
			' A zenith of 90.833° is the standard apparent sunrise altitude, allowing for
			' refraction and the Sun's radius.
			Dim HAarg As Double = (Math.Cos(DegreeToRad(90.833)) / (Math.Cos(DegreeToRad(latitude)) * Math.Cos(DegreeToRad(SDEC))) - Math.Tan(DegreeToRad(latitude)) * Math.Tan(DegreeToRad(SDEC)))
			' Math.Acos returns NaN when the argument lies outside −1 to 1, which happens during
			' polar day or night. That NaN flows up to GetDateTime.
			Dim HA As Double = RadToDegree(Math.Acos(HAarg))
			Return HA
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function SunDecline(ByVal julianCentury As Double) As Double
		Try
			Dim e As Double = ObliqCorr(julianCentury)
			Dim lambda As Double = SunApparentLongitude(julianCentury)
			' Example: apparent longitude 90° and obliquity 23.44° give a declination of 23.44°.
			Dim decl As Double = RadToDegree(Math.Asin(Math.Sin(DegreeToRad(e)) * Math.Sin(DegreeToRad(lambda))))
			Return decl
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function SunApparentLongitude(ByVal julianCentury As Double) As Double
		Dim SunApparentLongitudeVar As Double

		Try
			Dim SunLong As Double = SunTrueLongitude(julianCentury)
			' Subtracts small corrections that depend on the angle 125.04 − 1934.136T, which is
			' also used by ObliqCorr.
			SunApparentLongitudeVar = SunLong - 0.00569 - 0.00478 * Math.Sin(DegreeToRad(125.04 - 1934.136 * julianCentury))
		Catch ex As Exception
			LogError(ex)

		End Try

		Return SunApparentLongitudeVar
	End Function

	Public Function SunTrueLongitude(ByVal julianCentury As Double) As Double
		Try
			Dim SunGeoMeanLon As Double = GeomMeanLongSun(julianCentury)
			Dim SunEqOfCtr As Double = SunEquationOfCenter(julianCentury)

			Return SunGeoMeanLon + SunEqOfCtr
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function SunEquationOfCenter(ByVal julianCentury As Double) As Double
		Dim SunEquationOfCenterVar As Double = 0

		Try
			Dim SunGeoMeanAnom As Double = GeomMeanAnomSun(julianCentury)
			' Three sine terms in M, 2M and 3M with shrinking coefficients give the true longitude
			' minus the mean longitude, in degrees.
			SunEquationOfCenterVar = Math.Sin(DegreeToRad(SunGeoMeanAnom)) * (1.914602 - julianCentury * (0.004817 + 0.000014 * julianCentury)) + Math.Sin(DegreeToRad(2 * SunGeoMeanAnom)) * (0.019993 - 0.000101 * julianCentury) + Math.Sin(DegreeToRad(3 * SunGeoMeanAnom)) * 0.000289
		Catch ex As Exception
			LogError(ex)
		End Try

		Return SunEquationOfCenterVar
	End Function

	Public Function EquationOfTime(ByVal julianCentury As Double) As Double
		Try
			' This value is tan² of half the corrected obliquity, not the obliquity itself.
			Dim epsilon As Double = Math.Tan(DegreeToRad(ObliqCorr(julianCentury) / 2)) * Math.Tan(DegreeToRad(ObliqCorr(julianCentury) / 2))
			Dim eccent As Double = EccentEarthOrbit(julianCentury)
			Dim geomLong As Double = GeomMeanLongSun(julianCentury)
			Dim meanAnom As Double = GeomMeanAnomSun(julianCentury)
			' The bracket is in radians. RadToDegree then gives degrees, and times 4 gives minutes
			' of time, which is what CalcNoon and TrueSolarTime add.
			Dim eqTime As Double = 4 * RadToDegree(epsilon * Math.Sin(2 * DegreeToRad(geomLong)) - 2 * eccent * Math.Sin(DegreeToRad(meanAnom)) + 4 * eccent * epsilon * Math.Sin(DegreeToRad(meanAnom)) * Math.Cos(2 * DegreeToRad(geomLong)) - 0.5 * epsilon * epsilon * Math.Sin(4 * DegreeToRad(geomLong)) - 1.25 * eccent * eccent * Math.Sin(2 * DegreeToRad(meanAnom)))
			Return eqTime
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function GeomMeanLongSun(ByVal julianCentury As Double) As Double
		Try
			' Mod keeps the sign of the dividend, so a negative century, meaning a date before the
			' reference epoch, can give a negative angle. Sine and cosine are unaffected.
			Return (280.46646 + julianCentury * (36000.76983 + julianCentury * 0.0003032)) Mod 360
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function GeomMeanAnomSun(ByVal julianCentury As Double) As Double
		Try
			' Not reduced modulo 360, because it is only used inside sines and cosines.
			Return 357.52911 + julianCentury * (35999.05029 - 0.0001537 * julianCentury)
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function ObliqCorr(ByVal julianCentury As Double) As Double
		Try
			Dim tmpObliqEcliptic As Double = MeanObliqEcliptic(julianCentury)

			' Adds a small periodic correction to the mean obliquity.
			Return tmpObliqEcliptic + 0.00256 * Math.Cos(DegreeToRad(125.04 - 1934.136 * julianCentury))
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function MeanObliqEcliptic(ByVal julianCentury As Double) As Double
		Try
			' Builds degrees from 23°, 26′ and an arcsecond polynomial. At T = 0 it gives 23 + (26
			' + 21.448/60)/60 ≈ 23.439291.
			Return 23 + (26 + ((21.448 - julianCentury * (46.815 + julianCentury * (0.00059 - julianCentury * (0.001813)))) / 60)) / 60
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function EccentEarthOrbit(ByVal julianCentury As Double) As Double
		Try
			' At T = 0 this is 0.016708634, and it shrinks slowly with T.
			Return 0.016708634 - julianCentury * (0.000042037 + 0.0000001267 * julianCentury)
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function CalculateTimeZone(ByVal timezone As TimeZoneInfo) As Integer
		Try
			If timezone Is Nothing Then
				' Hours holds only the whole-hour part, so +5:30 gives 5. BaseUtcOffset never
				' includes daylight saving.
				Return TimeZoneInfo.Local.BaseUtcOffset.Hours
			Else
				Return timezone.BaseUtcOffset.Hours
			End If
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function JulianCentury(ByVal julianDay As Double) As Double
		Try
			' Centuries of 36525 days since JD 2451545. Example: JD 2451545 gives 0, and JD
			' 2451545 + 36525 gives 1.
			Return (julianDay - 2451545) / 36525
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function JulianDay(ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal hour As Double, ByVal minute As Double, ByVal second As Double, Optional ByVal timezone As Integer = 0) As Double
		Try
			' January and February count as months 13 and 14 of the previous year
			If month <= 2 Then
				year = year - 1
				month = month + 12
			End If

			' A and B form the century correction that every date gets, so each input is treated
			' as a Gregorian calendar date.
			Dim A As Double = Math.Floor(year / 100)
			Dim B As Double = 2 - A + Math.Floor(A / 4)
			' The −1524.5 shifts the count so C falls at midnight of the given day. That is why
			' TimeOfDay is added on top.
			Dim C As Double = Math.Floor(365.25 * (year + 4716)) + Math.Floor(30.6001 * (month + 1)) + day + B - 1524.5

			' take the time of the day
			Dim TimeOfDay As Double = hour / 24 + minute / 60 / 24 + second / 60 / 60 / 24

			' and return julian day
			Return C + TimeOfDay - timezone / 24
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function JulianDay(ByVal td As Date, Optional ByVal timezone As Integer = 0) As Double
		Return JulianDay(td.Year, td.Month, td.Day, td.Hour, td.Minute, td.Second, timezone)
	End Function
#End Region

	Public Function JulianDay2(ByVal dt As Date, Optional ByVal timezone As Integer = 0) As Double
		Try
			' OLE Automation day 0 is JD 2415018.5, so adding it converts OA days to Julian days.
			' Example: OA 36526.5 gives JD 2451545.
			Return dt.ToOADate + 2415018.5 - (timezone / 24)
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function

	Public Function JulianDay2(ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal hour As Integer, ByVal minute As Integer, ByVal second As Integer, Optional ByVal timezone As Integer = 0) As Double
		Dim dT As Date
		Try
			' If the parts do not form a valid date, the error is logged and dT keeps its default
			' value, which is still passed on below.
			dT = New Date(year, month, day, hour, minute, second)
		Catch ex As Exception
			LogError(ex)
		End Try

		Return JulianDay2(dT, timezone)
	End Function

#Region "Auxiliary functions"

	Public Function DegreeToRad(ByVal degrees As Double) As Double
		Return Math.PI * degrees / 180
	End Function

	Public Function RadToDegree(ByVal radians As Double) As Double
		Return 180 * radians / Math.PI
	End Function

	Public Function GetDateTime(ByVal time As Double, ByVal day As Date, Optional ByVal timezone As TimeZoneInfo = Nothing) As Date?
		Dim jDay As Double
		' NaN comes from HourAngleSunrise when there is no sunrise or sunset, and it maps to a
		' Nothing result.
		If Double.IsNaN(time) Then
			Return Nothing
		End If
		Try
			If timezone Is Nothing Then
				timezone = TimeZoneInfo.Local
			End If

			' get the julian day
			jDay = JulianDay(day, 0)
			' join to the time passed
			Dim actual As Double
			' BaseUtcOffset (used by CalculateTimeZone) excludes daylight saving, so one hour is
			' added here when the computed time falls in DST. On a switchover day the offset in
			' force at that time applies. The minutes of the base offset are added as well.
			If timezone.IsDaylightSavingTime(day.AddDays(time)) Then
				actual = 60
			Else
				actual = 0
			End If
			' Example: time 0.25 with a +5:30 zone outside daylight saving adds 30/1440. With
			' daylight saving in force, 90/1440 is added.
			jDay = jDay + time + (actual + timezone.BaseUtcOffset.Minutes) / 60 / 24
		Catch ex As Exception
			LogError(ex)
		End Try
		Return JulianTimeToUnixDateTime(jDay, day)
	End Function

	Private Function JulianTimeToUnixDateTime(julianDate As Double, day As Date) As Date
		Try
			' Diferencia entre la fecha Juliana y Unix (01/01/1970), en segundos
			Dim jul As Double = (julianDate - 2440587.5) * 86400
			' The result keeps DateTimeKind.Unspecified, because it stands for local clock time
			' and not UTC.
			Dim UnixTime As New Date(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Unspecified)
			UnixTime = UnixTime.AddSeconds(jul)
			Return UnixTime
		Catch ex As Exception
			LogError(ex)
		End Try
	End Function
#End Region

	Private Sub LogInfo(info As String)
		modLogWrapperHost.LogInfoAndPush(info, False)
	End Sub

	''' <summary>
	''' Every Catch block in the module routes through here, so calculation failures are reported
	''' without being rethrown.
	''' </summary>
	Private Sub LogError(ex As Exception)
		modLogWrapperHost.LogErrorAndPush(ex, False)
	End Sub

	Public Overrides Async Function UnloadModuleAsync(ct As System.Threading.CancellationToken) As Task(Of SiMonModuleResult)
		' Runs an empty routine on the thread pool and always reports success. Loading and
		' unloading change no state.
		Await Task.Run(AddressOf CopiedUnLoad)
		Return SiMonModuleResult.success
	End Function

	Public Overrides Async Function LoadModuleAsync(ct As System.Threading.CancellationToken) As Task(Of SiMonModuleResult)
		Await Task.Run(AddressOf CopiedLoad)
		Return SiMonModuleResult.success
	End Function

End Class

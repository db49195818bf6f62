Imports System.Globalization
Imports System.Threading
Imports Teigha.DatabaseServices

''' <summary>The host's list of functions with their descriptions, and a first function run through the example.</summary>
Public Class BuildTests

    <Fact>
    Public Sub ListShowsEveryFunctionWithItsGroupInTheUsersLanguage()
        ' The UI culture is thread-wide state, so it is saved here and put back in Finally;
        ' otherwise the German culture would stay set for later tests on the same thread.
        Dim before As CultureInfo = Thread.CurrentThread.CurrentUICulture
        Try
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("de-DE")
            ' ListFunctions is called once per culture, and the two lists differ, so the culture
            ' is read when the call is made.
            Dim german As List(Of String) = CBoxExample.Program.ListFunctions()
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
            Dim english As List(Of String) = CBoxExample.Program.ListFunctions()
            ' The German list has 26 entries, and each one has the form "group | name | group:
            ' description".
            Assert.Equal(26, german.Count)
            Assert.Contains("Kundenspezifisch | DRALAZO-KilDoublePoly | Kundenspezifisch: Bereinigt doppelte Polys", german)
            Assert.Contains("Blöcke und Attribute | Text zu Block finden | Blöcke und Attribute: Text zu Block finden", german)
            ' Only the group name follows the culture. The description of this function stays
            ' German in both lists.
            Assert.Contains("Customer specific | DRALAZO-KilDoublePoly | Customer specific: Bereinigt doppelte Polys", english)
            Assert.Contains("Blocks and attributes | Find Text to block | Blocks and attributes: Find Text to block", english)
            ' Neither culture's list may hold a line that carries the %INTERN% marker.
            Assert.DoesNotContain(german.Concat(english), Function(line) line.Contains("%INTERN%"))
        Finally
            Thread.CurrentThread.CurrentUICulture = before
        End Try
    End Sub

    <Fact>
    Public Sub KilldoublePolyErasesTheRepeatedSegmentInEitherDirection()
        ' There are three polylines on BRANDABSCHNITTE_2014: 0,0→5,0, its reverse 5,0→0,0, and a
        ' different segment 0,0→0,3. A fourth copy of the first segment sits on OTHER.
        Dim file As String = Write("kill.dwg",
            "<block name='*Model_Space'>
               <polyline layer='BRANDABSCHNITTE_2014'><vertex at='0,0'/><vertex at='5,0'/></polyline>
               <polyline layer='BRANDABSCHNITTE_2014'><vertex at='5,0'/><vertex at='0,0'/></polyline>
               <polyline layer='BRANDABSCHNITTE_2014'><vertex at='0,0'/><vertex at='0,3'/></polyline>
               <polyline layer='OTHER'><vertex at='0,0'/><vertex at='5,0'/></polyline>
             </block>")
        Assert.True(Run(file, "AcScriptObjects_DRALAZO_KilldoublePoly"))
        Dim polys As List(Of Polyline) = Entities(Read(file)).Cast(Of Polyline).ToList()
        ' The second vertices left are (5,0), (0,3), (5,0). The reversed repeat is erased and the
        ' distinct segment stays. The copy on OTHER repeats the first segment but survives.
        Assert.Equal({"(5,0)", "(0,3)", "(5,0)"}, polys.Select(Function(p) p.GetPoint2dAt(1).ToString()))
    End Sub

End Class

Imports System.Configuration
Imports System.Data.Common
Imports System.Globalization
Imports System.Threading
Imports Teigha.DatabaseServices

''' <summary>TORTERIOText2Block, refused by the licence server's stand-in, and IDGenBigGesch, whose floor codes come from PostgreSQL.</summary>
Public Class LicenceAndDatabaseTests

    <Fact>
    Public Sub Text2BlockWithoutActivationSaysSoAndChangesNothing()
        ' The UI culture is saved here and restored in the Finally block, so later tests on this
        ' thread do not inherit German or English messages.
        Dim before As CultureInfo = Thread.CurrentThread.CurrentUICulture
        Try
            ' The refusal is checked in both cultures because the expected message text differs by
            ' language.
            For Each culture As String In {"en-US", "de-DE"}
                Thread.CurrentThread.CurrentUICulture = New CultureInfo(culture)
                Dim file As String = Write("t2b.dwg",
                    "<block name='*Model_Space'>
                       <insert block='ROOM' layer='BLOCKS' position='0,0,0'><attrib tag='NAME' string='old'/></insert>
                       <text layer='TEXTS' position='1,0,0' string='EG-01'/>
                     </block>")
                ' Run returns False when the command is refused, even though the drawing has a
                ' ROOM block and an EG-01 text on the named layers that it could otherwise
                ' process.
                Assert.False(Run(file, "AcScriptObjects_TORTERIOText2Block", "BlockLayer=BLOCKS", "TextLayer=TEXTS", "BlockAttribute=NAME"))
                Assert.Contains(If(culture = "de-DE", "Modul nicht aktiviert.", "Module not activated."), Output)
                ' The NAME attribute still reads "old", which shows the refused command left the
                ' drawing unchanged.
                Assert.Equal("old", Atts(Entities(Read(file)).OfType(Of BlockReference).Single())("NAME").TextString)
            Next
        Finally
            Thread.CurrentThread.CurrentUICulture = before
        End Try
    End Sub

    <Fact>
    Public Sub IDGenBigGeschTranslatesTheFloorCodeThroughTheDatabase()
        Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("WeldezaOleDb")
        Using con As DbConnection = DbProviderFactories.GetFactory(setting.ProviderName).CreateConnection()
            con.ConnectionString = setting.ConnectionString
            con.Open()
            ' Deleting first means the insert below cannot create a duplicate OG1 row when the
            ' test is run again.
            Execute(con, "DELETE FROM BIGCAFM_FM_GESCHOSS_CODES WHERE CODE = ?", "OG1")
            ' OG1 is also the last part of the drawing's file name, and "01" is the Ebene value
            ' that should appear in the generated IDs.
            Execute(con, "INSERT INTO BIGCAFM_FM_GESCHOSS_CODES (CODE, Ebene) VALUES (?, ?)", "OG1", "01")
        End Using
        Dim file As String = Write("a_b_c_d_OG1.dwg",
            "<block name='*Model_Space'>
               <insert block='BodenBIG4_mod' layer='B_126A' position='0,0,0'>
                 <attrib tag='Nummer' string='012345' height='0.5'/><attrib tag='RAUM_ID' string='old'/>
               </insert>
               <insert block='BodenBIG4_mod' layer='B_126A' position='100,50,0'>
                 <attrib tag='Nummer' string='111222' position='100,50,0'/><attrib tag='W_m3' string='9' position='101,48,0'/>
               </insert>
             </block>")
        Assert.True(Run(file, "AcScriptObjects_IDGenBigGesch"))
        Dim brs As BlockReference() = Entities(Read(file)).OfType(Of BlockReference).ToArray()
        ' Nummer 012345 is split into 012-345, and the floor code 01 from the table is placed just
        ' before it.
        Assert.Equal("090881-001-01-012-345", Atts(brs(0))("RAUM_ID").TextString)
        ' A block without RAUM_ID gets a new one 1.5 text heights below its W_m3 attribute.
        Dim neu As AttributeReference = Atts(brs(1))("RAUM_ID")
        Assert.Equal("090881-001-01-111-222", neu.TextString)
        ' The y value 47.25 is 48 minus 0.75, which is 1.5 × 0.5.
        Assert.Equal(New Teigha.Geometry.Point3d(101, 47.25, 0), neu.Position)
    End Sub

    ''' <summary>
    ''' The parameters are unnamed and are bound by position to each ? in the SQL, so the values
    ''' must be passed in placeholder order.
    ''' </summary>
    Private Sub Execute(con As DbConnection, sql As String, ParamArray values As String())
        Using cmd As DbCommand = con.CreateCommand()
            cmd.CommandText = sql
            For Each v As String In values
                Dim p As DbParameter = cmd.CreateParameter()
                p.Value = v
                cmd.Parameters.Add(p)
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class

Imports MarcoPoloExport.def

' All runs write into one fixed folder and share one database: no tests in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the export as the program joins it, on data that each test inserts anew.
''' </summary>
Public Class ExportTests

    ''' <summary>
    ''' Captured once per test instance, so the inserted dates and the expected dates rest on the
    ''' same midnight.
    ''' </summary>
    Private ReadOnly today As Date = Now.Date
    ''' <summary>
    ''' The tests read the generated files from this folder. The constructor deletes it, so each
    ''' test sees only the files of its own run.
    ''' </summary>
    Private ReadOnly dataFolder As String = Path.Combine(Path.GetTempPath, "MarcoPoloData")
    ''' <summary>
    ''' A local folder that TransferSendsTheSevenFiles reads as the upload destination, so the
    ''' configured FTP server must store its uploads there.
    ''' </summary>
    Private Const ftpFolder As String = "/srv/marcopolo-ftp/marcopolo"

    ''' <summary>
    ''' xUnit builds a new instance for each test. LoadSettings reloads gConfig every time, so a
    ''' test that changes FTPDoTransfer or FTPPassword does not affect the next one.
    ''' </summary>
    Public Sub New()
        LoadSettings()
        gConfig.FTPDoTransfer = False
        If Directory.Exists(dataFolder) Then Directory.Delete(dataFolder, True)
        ' The start of the periodic window as the assertions expect it. The fixtures are placed
        ' exactly at it or a minute before it.
        Dim windowStart = today.AddDays(-gConfig.DaysToGenerate)

        Using db As New dcMarcoPoloDataContext(gCxString)
            ' Rows are deleted before the rows they point to: payments and lines before receipts,
            ' articles before models, colours and sizes, and models before subcategories and
            ' suppliers.
            db.VentePaiements.Delete()
            db.VenteLignes.Delete()
            db.Ventes.Delete()
            db.StatAchats.Delete()
            db.Article.Delete()
            db.GetTable(Of Couleur).Delete()
            db.GetTable(Of Taille).Delete()
            db.Model.Delete()
            db.GetTable(Of SousCategorie).Delete()
            db.GetTable(Of Categorie).Delete()
            db.FournMags.Delete()
            db.CarteFidel.Delete()

            ' Only supplier 10 appears in REF_PDV; supplier 20 is the one the models point to.
            db.Insert(New FournMag With {.id = 10, .type = 2, .raison_sociale = "Boutique Paris"})
            ' Double quotes inside stored text come out as single quotes in the exported files, as
            ' the REF_PRODUIT and CONTACT assertions show.
            db.Insert(New FournMag With {.id = 20, .type = 1, .raison_sociale = "Atelier ""Sud"""})
            db.Insert(New Categorie With {.id = 1, .nom = "Robes"})
            db.Insert(New SousCategorie With {.id = 2, .idCat = 1, .nom = "Robes longues"})
            ' Model 0 and article 0 are present in the data but absent from the expected
            ' REF_PRODUIT and REF_ARTICLE rows.
            db.Insert(New Model With {.id = 0, .nom = "Divers", .visible = True, .idSCat = 2, .idFourn = 20})
            db.Insert(New Model With {.id = 5, .nom = "Robe ""Eté""", .visible = True, .idSCat = 2, .idFourn = 20})
            db.Insert(New Model With {.id = 6, .nom = "Robe courte", .visible = False, .idSCat = 2, .idFourn = 20})
            db.Insert(New Couleur With {.id = 1, .nom = "Rouge ""vif"""})
            db.Insert(New Taille With {.id = 1, .nom = "M"})
            db.Insert(New Article With {.id = 0, .idMod = 0, .idCouleur = 1, .idTaille = 1, .visible = True, .codeB_EAN = "3000000000000"})
            db.Insert(New Article With {.id = 50, .idMod = 5, .idCouleur = 1, .idTaille = 1, .visible = True, .codeB_EAN = "3000000000050"})
            db.Insert(New Article With {.id = 51, .idMod = 6, .idCouleur = 1, .idTaille = 1, .visible = False, .codeB_EAN = "3000000000051"})
            ' Two purchases of article 50; the expected first-purchase date is the earlier one,
            ' 02/01/2026.
            db.Insert(New StatAchat With {.idMod = 5, .idArt = 50, .date = New Date(2026, 1, 5)})
            db.Insert(New StatAchat With {.idMod = 5, .idArt = 50, .date = New Date(2026, 1, 2)})

            ' Card 1 is changed at the very start of the window, card 2 a minute before it.
            db.Insert(New CarteFidel With {.id = 1, .intitule = 1, .prenom = "Anne", .nom = "Durand", .email = "anne@example.com", .tel = "0100000000", .mobile = "0600000000", .isOptOut = False,
                      .adr = "1 rue ""Haute""", .cp = "75001", .ville = "Paris", .moisNaiss = 307, .anneeNaiss = 1980, .dateCreation = New Date(2020, 1, 1), .dateModif = windowStart, .idMag = 10})
            ' Card 2 is opted out and has no phone, email or birth year. Its expected CONTACT
            ' cells are civility 3, empty opt-ins, an empty first address line and the second line
            ' Bât 'B'.
            db.Insert(New CarteFidel With {.id = 2, .intitule = 4, .prenom = "Paul", .nom = "Martin", .isOptOut = True, .adr = "NON RENSEIGNÉ", .adr2 = "Bât ""B""",
                      .moisNaiss = 307, .dateCreation = New Date(2020, 1, 1), .dateModif = windowStart.AddMinutes(-1), .idMag = 10})
            ' Card 3 is opted out but has a mobile, and its expected opt-ins are 0 and 0. Card 1,
            ' not opted out, expects 1 and 1.
            db.Insert(New CarteFidel With {.id = 3, .intitule = 0, .prenom = "Lou", .nom = "Petit", .mobile = "0611111111", .isOptOut = True, .adr = "2 rue Basse",
                      .anneeNaiss = 1990, .dateCreation = today, .dateModif = today, .idMag = 10})

            ' Receipt 101 has no card; receipt 102 is dated a minute before the window.
            db.Insert(New Vente With {.id = 100, .idCarte = 1, .idMag = 10, .date = windowStart, .montant = 59.9D})
            ' Receipt 101 is dated 10:00 today, inside the window for any DaysToGenerate of zero
            ' or more.
            db.Insert(New Vente With {.id = 101, .idMag = 10, .date = today.AddHours(10), .montant = 20D})
            db.Insert(New Vente With {.id = 102, .idCarte = 2, .idMag = 10, .date = windowStart.AddMinutes(-1), .montant = 15.5D})
            db.Insert(New VenteLigne With {.id = 1000, .idVente = 100, .idArt = 50, .qte = 1, .montant = 39.9D})
            db.Insert(New VenteLigne With {.id = 1001, .idVente = 100, .idArt = 51, .qte = 2, .montant = 20D})
            db.Insert(New VenteLigne With {.id = 1002, .idVente = 101, .idArt = 50, .qte = 1, .montant = 10D})
            db.Insert(New VenteLigne With {.id = 1003, .idVente = 101, .idArt = 51, .qte = 1, .montant = 10D})
            db.Insert(New VenteLigne With {.id = 1004, .idVente = 102, .idArt = 50, .qte = 1, .montant = 15.5D})
            db.Insert(New VentePaiement With {.id = 2000, .idVente = 100, .mode = "CB", .montant = 50D})
            db.Insert(New VentePaiement With {.id = 2001, .idVente = 100, .mode = "ESP", .montant = 9.9D})
            db.Insert(New VentePaiement With {.id = 2002, .idVente = 101, .mode = "CB", .montant = 15D})
            db.Insert(New VentePaiement With {.id = 2003, .idVente = 101, .mode = "CHQ", .montant = 5D})
            db.Insert(New VentePaiement With {.id = 2004, .idVente = 102, .mode = "CB", .montant = 15.5D})
        End Using
    End Sub

    ''' <summary>
    ''' The result text is passed as the assertion message, so a failing step's error shows in the
    ''' test output.
    ''' </summary>
    Private Function Run(generateAll As Boolean) As String
        Dim result As String = ""
        Assert.True(MarcoPoloGenerate.StartGeneration(result, generateAll), result)
        Return result
    End Function

    ''' <summary>The data rows of a generated file, quotes left out, in order.</summary>
    Private Function Rows(scope As String) As String()
        ' Skip drops the header, and removing every double quote turns empty quoted cells into
        ' empty strings. Order sorts the rows as strings, so the assertions do not depend on write
        ' order.
        Dim lines = File.ReadAllLines(Path.Combine(dataFolder, String.Format("{0}_PS_{1:yyyyMMdd}.txt", scope, Now)))
        Return lines.Skip(1).Select(Function(l) l.Replace("""", "")).Order.ToArray
    End Function

    ''' <summary>
    ''' Formats dates like the generators do, with the current culture's separator.
    ''' </summary>
    Private Function Day(d As Date) As String
        Return d.ToString("dd/MM/yyyy")
    End Function

    <Fact>
    Public Sub PeriodicExportKeepsTheWindowForCardsAndReceiptsAndSendsNothingWhenTransferIsOff()
        Dim result = Run(False)

        ' Column 2 is the contact id. Card 1, modified exactly at the window start, is kept
        ' because the comparison is >=; card 2, a minute earlier, is not.
        Assert.Equal({"1", "3"}, Rows("CONTACT_2").Select(Function(r) r.Split("|"c)(2)))
        Assert.Equal({"100", "101"}, Rows("TICKET").Select(Function(r) r.Split("|"c)(1)))
        ' Each step's part of the result holds its own count.
        Assert.Contains("CONTACT résultat génération: " & vbCrLf & "2 lignes" & vbCrLf & vbCrLf, result)
        ' Two models, 5 and 6; model 0 is not counted.
        Assert.Contains("REF_PRODUIT résultat génération: " & vbCrLf & "2 lignes" & vbCrLf & vbCrLf, result)
        ' Payments 2000 to 2003; payment 2004 belongs to receipt 102, which is outside the window.
        Assert.Contains("MOYEN_PAIEMENT résultat génération: " & vbCrLf & "4 lignes" & vbCrLf & vbCrLf, result)
        Assert.DoesNotContain("Transfer", result)
    End Sub

    <Fact>
    Public Sub FullExportHasNoDateFilter()
        Dim result = Run(True)

        ' Without the filter, card 2 and receipt 102 come back: three cards, three receipts and
        ' five lines.
        Assert.Equal(3, Rows("CONTACT_2").Length)
        Assert.Equal(3, Rows("TICKET").Length)
        Assert.Equal(5, Rows("LIGNE_TICKET").Length)
        Assert.Contains("TICKET résultat génération: " & vbCrLf & "3 lignes", result)
        Assert.Contains("MOYEN_PAIEMENT résultat génération: " & vbCrLf & "5 lignes", result)
    End Sub

    <Fact>
    Public Sub ContactMapsCivilityBirthDateOptInAndAddress()
        Run(True)
        Dim cells = Rows("CONTACT_2").Select(Function(r) r.Split("|"c)).ToArray

        ' Every CONTACT row has 48 cells.
        Assert.All(cells, Sub(c) Assert.Equal(48, c.Length))
        ' id, civility, birth date, optin call, optin SMS, address 1, address 2
        Dim picked = cells.Select(Function(c) String.Join("|", c(2), c(3), c(10), c(17), c(18), c(19), c(20))).ToArray
        ' Card 1 maps intitule 1 to civility 2, and moisNaiss 307 with anneeNaiss 1980 to
        ' 07/03/1980.
        Assert.Equal({"1|2|07/03/1980|1|1|1 rue 'Haute'|", "2|3|||||Bât 'B'", "3|0||0|0|2 rue Basse|"}, picked)
        Assert.Equal({"PS", "BO", "1", "2", "", "Anne", "Durand"}, cells(0).Take(7))
        ' Cells 29 to 34 of card 1: creation date, source, modification date at the window start,
        ' source, an empty cell and shop 10.
        Assert.Equal({"01/01/2020", "BO", Day(today.AddDays(-gConfig.DaysToGenerate)), "BO", "", "10"}, cells(0).Skip(29).Take(6))
    End Sub

    <Fact>
    Public Sub ContactFailsAloneOnAnUnknownCivilityAndTheProgramExitsOne()
        Using db As New dcMarcoPoloDataContext(gCxString)
            ' intitule 9 has no mapping, so CONTACT fails with a message that quotes '9'. The
            ' other steps still run, but the run as a whole fails.
            db.Insert(New CarteFidel With {.id = 4, .intitule = 9, .adr = "", .dateCreation = today, .dateModif = today, .idMag = 10})
        End Using
        Dim output As New StringWriter
        ' Captures what Main prints, since Main reports only through the console and its exit
        ' code.
        Console.SetOut(output)

        Assert.Equal(1, Program.Main({"/all"}))

        Assert.Matches("CONTACT résultat génération: \r\n.*'9'", output.ToString)
        Assert.Contains("REF_PDV résultat génération: " & vbCrLf & "1 lignes", output.ToString)
        Assert.Equal(3, Rows("TICKET").Length)
    End Sub

    <Fact>
    Public Sub RefPdvHoldsTheShopsOnly()
        Run(False)

        ' Supplier 20 is not listed; the fixed dates 01/01/1900 fill the date cells.
        Assert.Equal({"PS|10|Boutique Paris|Boutique|||||||FR|01/01/1900|01/01/1900|01/01/1900|1"}, Rows("REF_PDV"))
    End Sub

    <Fact>
    Public Sub RefProduitHoldsTheModelsWithTheirFamiliesAndFirstPurchase()
        Run(False)

        ' A visible model gives O and a hidden one N. A model with no purchase gets 01/01/1900 as
        ' its first purchase.
        Assert.Equal({"PS|5|Robes|Robes longues|||Robe 'Eté'|Atelier 'Sud'|||O|02/01/2026||",
                      "PS|6|Robes|Robes longues|||Robe courte|Atelier 'Sud'|||N|01/01/1900||"}, Rows("REF_PRODUIT"))
    End Sub

    <Fact>
    Public Sub RefArticleHoldsTheArticlesByEan()
        ' Article 52's visibility is unset.
        Using db As New dcMarcoPoloDataContext(gCxString)
            db.Insert(New Article With {.id = 52, .idMod = 5, .idCouleur = 1, .idTaille = 1, .codeB_EAN = "3000000000052"})
        End Using
        Run(False)

        Assert.Equal({"PS|3000000000050|5|Rouge 'vif'|M|O|02/01/2026|||||",
                      "PS|3000000000051|6|Rouge 'vif'|M|N|01/01/1900|||||",
                      "PS|3000000000052|5|Rouge 'vif'|M|N|01/01/1900|||||"}, Rows("REF_ARTICLE"))
    End Sub

    <Fact>
    Public Sub TicketHoldsTheReceiptsWithInvariantAmounts()
        ' Under fr-FR, amounts must still use a point.
        CultureInfo.CurrentCulture = New CultureInfo("fr-FR")
        Run(True)

        ' Receipt 102 is a minute before the window's midnight, so its date is the previous day.
        Assert.Equal({"PS|100|1|10|" & Day(today.AddDays(-gConfig.DaysToGenerate)) & "|59.90",
                      "PS|101||10|" & Day(today) & "|20.00",
                      "PS|102|2|10|" & Day(today.AddDays(-gConfig.DaysToGenerate - 1)) & "|15.50"}, Rows("TICKET"))
    End Sub

    <Fact>
    Public Sub LigneTicketHoldsTheLinesOfTheWindowByEanAndModel()
        Run(False)

        Assert.Equal({"PS|100|1000|3000000000050|5|1|39.90", "PS|100|1001|3000000000051|6|2|20.00",
                      "PS|101|1002|3000000000050|5|1|10.00", "PS|101|1003|3000000000051|6|1|10.00"}, Rows("LIGNE_TICKET"))
    End Sub

    <Fact>
    Public Sub MoyenPaiementHoldsThePaymentsOfTheWindow()
        Run(False)

        Assert.Equal({"PS|100|CB|50.00", "PS|100|ESP|9.90", "PS|101|CB|15.00", "PS|101|CHQ|5.00"}, Rows("MOYEN_PAIEMENT"))
    End Sub

    <Fact>
    Public Sub TransferSendsTheSevenFiles()
        ' Empties the destination so that only this run's uploads are compared.
        For Each f In Directory.GetFiles(ftpFolder)
            File.Delete(f)
        Next
        gConfig.FTPDoTransfer = True

        Dim result = Run(True)

        Assert.Contains("TICKET_PS_" & Now.ToString("yyyyMMdd") & ".txt envoyé", result)
        ' Maps each local file to the path it should have on the server. The seven files are then
        ' compared byte for byte.
        Dim sent = Directory.GetFiles(dataFolder).Select(Function(f) Path.Combine(ftpFolder, Path.GetFileName(f))).ToArray
        Assert.Equal(7, sent.Length)
        Assert.All(sent, Sub(f) Assert.Equal(File.ReadAllBytes(Path.Combine(dataFolder, Path.GetFileName(f))), File.ReadAllBytes(f)))
    End Sub

    <Fact>
    Public Sub TransferRefusedFailsTheRunAndKeepsTheFiles()
        gConfig.FTPDoTransfer = True
        ' The server refuses the login with FTP reply 530. Upload catches the error for each file,
        ' so the run returns False while the generated files stay in dataFolder.
        gConfig.FTPPassword = "wrong"
        Dim result As String = ""

        Assert.False(MarcoPoloGenerate.StartGeneration(result, True))

        Assert.Contains("(530)", result)
        Assert.Equal(7, Directory.GetFiles(dataFolder).Length)
    End Sub

End Class

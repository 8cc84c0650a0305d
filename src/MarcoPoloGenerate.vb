' Builds pipe-separated UTF-8 export files for loyalty contacts, stores, products, articles,
' tickets, ticket lines and payment methods, then can send them by FTP. StartGeneration is the
' public entry point. It picks the period and creates a working folder under the system temp path.
' It then calls each private generator in a fixed order, passing one log string by reference that
' each step overwrites with its row count or error message. Each generator shown opens its own
' data context on gCxString, writes a quoted header row, then writes one row per record through a
' reused cStringSeparator. The overall result turns False when any step or the upload fails, but
' later steps still run.
Imports System.IO
Imports Syvoza
Imports MarcoPoloExport.def

Partial Public Class MarcoPoloGenerate

    ''' <summary>
    ''' Returns True only when every generator succeeds, and the upload too if it runs. result is
    ''' rebuilt from scratch and gets one timestamped block per step. With generateAll, days is -1,
    ''' which Contact reads as no date filter. Otherwise days comes from gConfig.DaysToGenerate, so
    ''' 7 keeps contacts modified since midnight seven days ago.
    ''' </summary>
    Public Shared Function StartGeneration(ByRef result As String, generateAll As Boolean) As Boolean
        Dim logFichier As String = ""
        Dim r As Boolean = True
        Dim fileName As String
        Dim filesList As New List(Of String)
        Dim days As Integer

        If generateAll Then
            result = String.Format("{0}: Début génération (toutes périodes).{1}{2}", Now, vbCrLf, vbCrLf)
            days = -1
        Else
            result = String.Format("{0}: Début génération ({1} jours).{2}{3}", Now, gConfig.DaysToGenerate, vbCrLf, vbCrLf)
            days = gConfig.DaysToGenerate
        End If

        '----- Génération des fichiers Marco Polo -----

        Dim dataFolder As String = Path.Combine(Path.GetTempPath, "MarcoPoloData")
        ' The folder is reused across runs. A file with the same name is replaced, because each
        ' writer opens with append set to False.
        If Not Directory.Exists(dataFolder) Then Directory.CreateDirectory(dataFolder)

        '- Contact
        fileName = Path.Combine(dataFolder, GetFileName("CONTACT_2"))
        ' A failed step only clears r. Its file stays out of filesList, so it is never uploaded,
        ' and the next steps still run. logFichier holds this step's count or error message when
        ' it is appended just below.
        If Contact(fileName, days, logFichier) Then
            filesList.Add(fileName)
        Else
            r = False
        End If
        result &= String.Format("{0}: CONTACT résultat génération: {1}{2}{3}", Now, vbCrLf, logFichier, vbCrLf)

        '- Ref_Pdv
        fileName = Path.Combine(dataFolder, GetFileName("REF_PDV"))
        ' The store, product and article references take no days value and are always exported in
        ' full.
        If RefPdv(fileName, logFichier) Then
            filesList.Add(fileName)
        Else
            r = False
        End If
        result &= String.Format("{0}: REF_PDV résultat génération: {1}{2}{3}", Now, vbCrLf, logFichier, vbCrLf)

        '- Ref_produit
        fileName = Path.Combine(dataFolder, GetFileName("REF_PRODUIT"))
        If RefProduit(fileName, logFichier) Then
            filesList.Add(fileName)
        Else
            r = False
        End If
        result &= String.Format("{0}: REF_PRODUIT résultat génération: {1}{2}{3}", Now, vbCrLf, logFichier, vbCrLf)

        '- Ref_Article
        fileName = Path.Combine(dataFolder, GetFileName("REF_ARTICLE"))
        If RefArticle(fileName, logFichier) Then
            filesList.Add(fileName)
        Else
            r = False
        End If
        result &= String.Format("{0}: REF_ARTICLE résultat génération: {1}{2}{3}", Now, vbCrLf, logFichier, vbCrLf)

        '- Ticket
        fileName = Path.Combine(dataFolder, GetFileName("TICKET"))
        ' Ticket, LigneTicket and MoyenPaiement get the same days value as Contact, so with
        ' generateAll all four cover every period.
        If Ticket(fileName, days, logFichier) Then
            filesList.Add(fileName)
        Else
            r = False
        End If
        result &= String.Format("{0}: TICKET résultat génération: {1}{2}{3}", Now, vbCrLf, logFichier, vbCrLf)

        '- Ligne_Ticket
        fileName = Path.Combine(dataFolder, GetFileName("LIGNE_TICKET"))
        If LigneTicket(fileName, days, logFichier) Then
            filesList.Add(fileName)
        Else
            r = False
        End If
        result &= String.Format("{0}: LIGNE_TICKET résultat génération: {1}{2}{3}", Now, vbCrLf, logFichier, vbCrLf)

        '- Moyen_paiement
        fileName = Path.Combine(dataFolder, GetFileName("MOYEN_PAIEMENT"))
        If MoyenPaiement(fileName, days, logFichier) Then
            filesList.Add(fileName)
        Else
            r = False
        End If
        result &= String.Format("{0}: MOYEN_PAIEMENT résultat génération: {1}{2}{3}", Now, vbCrLf, logFichier, vbCrLf)

        ' The transfer is skipped when it is disabled in configuration or when no file was
        ' produced. It receives only the paths from steps that succeeded, and its message replaces
        ' logFichier before being logged.
        If gConfig.FTPDoTransfer AndAlso filesList.Count <> 0 Then
            If Not MarcoPoloFTP.Upload(filesList, logFichier) Then r = False
            result &= String.Format("{0}: Transfer: {1}{2}{3}", Now, vbCrLf, logFichier, vbCrLf)
        End If

        Return r

    End Function


    ''' <summary>
    ''' Writes one row per loyalty card: all cards when days is -1, otherwise those whose dateModif
    ''' falls on or after midnight days ago. On success result holds the row count. On any exception
    ''' it holds the message and False is returned, though a partly written file may stay on disk.
    ''' </summary>
    Private Shared Function Contact(fileName As String, days As Integer, ByRef result As String) As Boolean

        Dim r As Boolean

        Try
            ' Each generator opens and disposes its own data context, so no connection is shared
            ' between files.
            Using db As New dcMarcoPoloDataContext(gCxString)
                Dim lstCartes As List(Of CarteFidel)
                If days = -1 Then
                    lstCartes = (From f In db.CarteFidel Select f).ToList
                Else
                    lstCartes = (From f In db.CarteFidel Where f.dateModif >= Now.Date.AddDays(-days) Select f).ToList
                End If
                ' Maps the card's intitule to the exported civility code: 0 stays 0, 1 becomes 2,
                ' 2 and 3 both become 1, and 4 becomes 3. A value outside 0 to 4 makes the lookup
                ' throw, which reaches the Catch and fails the whole file.
                Dim intitules As New Dictionary(Of Short, Short) From {{0, 0}, {1, 2}, {2, 1}, {3, 1}, {4, 3}}

                Using strmOut As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                    Dim strSep As New slTools.cStringSeparator("|")
                    strSep.QuotedData = True

                    strmOut.WriteLine("""Marque""|""Source""|""ID Contact""|""Civilité""|""Complement Civilité""|""Prénom""|""Nom""|""Type contact""|""Raison sociale""|""Fonction""|""Date de naissance""|""Adresse email 1""|""Adresse email 2""|""Optin email""|""Tel domicile""|""Tel mobile""|""Tel professionnel""|""Optin appel telephonique""|""Optin SMS""|""Adresse ligne 1""|""Adresse ligne 2""|""Adresse ligne 3""|""Adresse ligne 4""|""Code Postal""|""Ville""|""Pays""|""Optin courrier""|""PND ""|""Adresse inexploitable""|""Date de création""|""Source de création""|""Date de dernière modification""|""Source de dernière modification""|""Magasin de rattachement""|""Magasin de création""|""Nationalité""|""Langue""|""Canal de préférence""|""Contact fermé""|""Type client""|""NPS post-achat RETAIL""|""Date NPS achat RETAIL""|""NPS post-achat WEB""|""Date NPS post achat web""|""NPS post contact SAV""|""Date NPS post contact SAV""|""Date dernier achat web""|""Date dernier achat boutique""")

                    Dim moisNaiss As Integer, jourNaiss As Integer, anneNaiss As Integer
                    Dim optinSMS As String

                    For Each carte In lstCartes
                        ' moisNaiss packs month and day as month times 100 plus day. For example,
                        ' 304 splits into month 3 and day 4 by integer division and remainder.
                        If carte.moisNaiss.HasValue Then
                            moisNaiss = carte.moisNaiss.Value \ 100
                            jourNaiss = carte.moisNaiss.Value Mod 100
                        Else
                            moisNaiss = 0
                            jourNaiss = 0
                        End If
                        If carte.anneeNaiss.HasValue Then
                            anneNaiss = carte.anneeNaiss.Value
                        Else
                            anneNaiss = 0
                        End If
                        ' With no mobile number the opt-in is left empty. Otherwise an opted-out
                        ' card gives "0" and any other card gives "1". The same value fills both
                        ' the phone-call and SMS opt-in columns below.
                        If String.IsNullOrEmpty(carte.mobile) Then
                            optinSMS = ""
                        Else
                            optinSMS = If(carte.isOptOut, "0", "1")
                        End If

                        ' The separator is shared by all rows, so Clean must run first or the
                        ' previous card's values would end up in this line. Elements must be added
                        ' in the header's column order, 48 per row.
                        strSep.Clean()
                        strSep.AddElement("PS")                         '"Marque"
                        strSep.AddElement("BO")                         '"Source"
                        strSep.AddElement(carte.id)                     '"ID Contact"
                        strSep.AddElement(intitules(carte.intitule))          '"Civilité"
                        strSep.AddElement("")                           '"Complement Civilité"
                        strSep.AddElement(carte.prenom)                 '"Prénom"
                        strSep.AddElement(carte.nom)                    '"Nom"
                        strSep.AddElement("")                           '"Type contact"
                        strSep.AddElement("")                           '"Raison sociale"
                        strSep.AddElement("")                           '"Fonction"
                        ' A birth date is written only when year, month and day are all non-zero.
                        ' It is then output as day and month padded to two digits and year to
                        ' four, separated by slashes. A missing year leaves the column empty even
                        ' when the day and month are known.
                        If anneNaiss = 0 Or moisNaiss = 0 Or jourNaiss = 0 Then
                            strSep.AddElement("")                           '"Date naissance"
                        Else
                            strSep.AddElement(String.Format("{0:00}/{1:00}/{2:0000}", jourNaiss, moisNaiss, anneNaiss))                         '"Date naissance"
                        End If
                        strSep.AddElement(carte.email)                  '"Adresse email 1"
                        strSep.AddElement("")                           '"Adresse email 2"
                        strSep.AddElement("")                           '"Optin email"
                        strSep.AddElement(carte.tel)                    '"Tel domicile"
                        strSep.AddElement(carte.mobile)                 '"Tel mobile"
                        strSep.AddElement("")                           '"Tel professionnel"
                        strSep.AddElement(optinSMS)                     '"Optin appel telephonique"
                        strSep.AddElement(optinSMS)                     '"Optin SMS"
                        ' Addresses starting with the text NON RENSEIGNÉ are exported empty. In
                        ' other addresses, double quotes become apostrophes, as in product and
                        ' article names.
                        strSep.AddElement(If(carte.adr.StartsWith("NON RENSEIGNÉ"), "", carte.adr.Replace("""", "'")))                       '"Adresse ligne 1"
                        ' adr2 may be empty or Nothing, and both give an empty column.
                        strSep.AddElement(If(String.IsNullOrEmpty(carte.adr2), "", carte.adr2.Replace("""", "'")))                       '"Adresse ligne 2"
                        strSep.AddElement("")                           '"Adresse ligne 3"
                        strSep.AddElement("")                           '"Adresse ligne 4"
                        strSep.AddElement(carte.cp)                     '"Code Postal"
                        strSep.AddElement(carte.ville)                  '"Ville"
                        strSep.AddElement("FR")                         '"Pays"
                        strSep.AddElement("")                           '"Optin courrier"
                        strSep.AddElement("")                           '""PND "
                        strSep.AddElement("")                           '"Adresse inexploitable"
                        ' Dates are written day/month/year. Both source columns repeat the fixed
                        ' BO used for the Source column.
                        strSep.AddElement(String.Format("{0:dd/MM/yyyy}", carte.dateCreation))    '"Date de création"
                        strSep.AddElement("BO")                         '"Source de création"
                        strSep.AddElement(String.Format("{0:dd/MM/yyyy}", carte.dateModif))       '"Date de dernière modification"
                        strSep.AddElement("BO")                         '"Source de dernière modification"
                        strSep.AddElement("")                           '"Magasin de rattachement"
                        strSep.AddElement(carte.idMag)                  '"Magasin de création"
                        strSep.AddElement("FR")                         '"Nationalité"
                        strSep.AddElement("FR")                         '"Langue"
                        strSep.AddElement("")                           '"Canal de préférence"
                        strSep.AddElement("")                           '"Contact fermé"
                        strSep.AddElement("")                           '"Type client"
                        strSep.AddElement("")                           '"NPS post-achat RETAIL"
                        strSep.AddElement("")                           '"Date NPS achat RETAIL"
                        strSep.AddElement("")                           '"NPS post-achat WEB"
                        strSep.AddElement("")                           '"Date NPS post achat web"
                        strSep.AddElement("")                           '"NPS post contact SAV"
                        strSep.AddElement("")                           '"Date NPS post contact SAV"
                        strSep.AddElement("")                           '"Date dernier achat web"
                        strSep.AddElement("")                           '"Date dernier achat boutique"

                        strmOut.WriteLine(strSep.Build)
                    Next

                End Using

                ' Counts the list already loaded in memory, so the figure equals the number of
                ' data rows written, header excluded.
                result = String.Format("{0} lignes{1}", lstCartes.Count, vbCrLf)

            End Using

            r = True

        Catch ex As Exception
            result = ex.Message & vbCrLf
            r = False
        End Try

        Return r

    End Function


    ''' <summary>
    ''' Exports every FournMags row whose type is 2 as a store. Each row gets the fixed values
    ''' Boutique and FR, 01/01/1900 for all three dates, and active flag 1. The address columns stay
    ''' empty.
    ''' </summary>
    Private Shared Function RefPdv(fileName As String, ByRef result As String) As Boolean

        Dim r As Boolean

        Try
            Using db As New dcMarcoPoloDataContext(gCxString)
                ' The query is not loaded into a list. Enumerating it in the loop and calling
                ' Count later each run it against the database.
                Dim lstPdv = From x In db.FournMags Where x.type = 2

                Dim strSep As New slTools.cStringSeparator("|")
                strSep.QuotedData = True

                Using strmOut As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                    strmOut.WriteLine("""Marque""|""ID PDV""|""Nom PDV""|""Type PDV""|""Adresse ligne 1""|""Adresse ligne 2""|""Adresse ligne 3""|""Adresse ligne 4""|""Code Postal""|""Ville ""|""Pays""|""Date création""|""Date de mise à jour""|""Date désactivation""|""Flag actif""")

                    For Each Mag In lstPdv
                        strSep.Clean()
                        strSep.AddElement("PS")
                        strSep.AddElement(Mag.id)
                        strSep.AddElement(Mag.raison_sociale)
                        strSep.AddElement("Boutique")
                        strSep.AddElement("")
                        strSep.AddElement("")
                        strSep.AddElement("")
                        strSep.AddElement("")
                        strSep.AddElement("")
                        strSep.AddElement("")
                        strSep.AddElement("FR")
                        strSep.AddElement("01/01/1900")
                        strSep.AddElement("01/01/1900")
                        strSep.AddElement("01/01/1900")
                        ' Here the active flag is the number 1, whereas products and articles use
                        ' O or N.
                        strSep.AddElement(1)
                        strmOut.WriteLine(strSep.Build)
                    Next

                End Using

                ' Count runs its own query here, while the data context is still open inside the
                ' Using.
                result = String.Format("{0} lignes{1}", lstPdv.Count, vbCrLf)
            End Using

            r = True
        Catch ex As Exception
            result = ex.Message & vbCrLf
            r = False
        End Try

        Return r
    End Function

    ''' <summary>
    ''' Exports every model with id above 0, with its category, subcategory and supplier names. The
    ''' creation date is the earliest purchase date recorded for the model in StatAchats, or
    ''' 01/01/1900 when it has none.
    ''' </summary>
    Private Shared Function RefProduit(fileName As String, ByRef result As String) As Boolean

        Dim r As Boolean

        Try

            Using db As New dcMarcoPoloDataContext(gCxString)
                Dim lstRefProduit = (From m In db.Model
                                     Where m.id > 0
                                     Select New With {.id = m.id, .visible = m.visible, .nomMod = m.nom, .nomCat = m.SousCategorie.Categorie.nom, .nomSCat = m.SousCategorie.nom, .nomFourn = m.FournMag.raison_sociale})

                ' Groups all purchase statistics by model and keeps the minimum date. The result
                ' is loaded once into a dictionary, so products need no extra query per row. For a
                ' model bought on three different dates, only the earliest is kept.
                Dim dicStatsAchat = (From s In db.StatAchats Group By idMod = s.idMod Into firstDate = Min(s.date)).ToDictionary(Function(x) x.idMod, Function(y) y.firstDate)

                Using strmOut As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                    Dim strSep As New slTools.cStringSeparator("|")
                    strSep.QuotedData = True

                    Dim flagActif As String
                    Dim dateCreation As Date

                    strmOut.WriteLine("""Marque""|""Code Produit""|""Famille produit niveau 1""|""Famille produit niveau 2""|""Famille produit niveau 3""|""Famille produit niveau 4""|""Libelle produit""|""Collection""|""Saison""|""Univers""|""Flag actif""|""Date création""|""Date modification""|""Date désactivation""")

                    For Each produit In lstRefProduit
                        ' visible True gives O and False gives N, and the same values are used for
                        ' articles.
                        flagActif = If(produit.visible, "O", "N")

                        If dicStatsAchat.ContainsKey(produit.id) Then
                            dateCreation = dicStatsAchat(produit.id)
                        Else
                            dateCreation = New Date(1900, 1, 1)
                        End If

                        strSep.Clean()
                        strSep.AddElement("PS")                                         '"Marque"
                        strSep.AddElement(produit.id)                                   '"Code Produit"
                        strSep.AddElement(produit.nomCat)                               '"Famille produit niveau 1"
                        strSep.AddElement(produit.nomSCat)                              '"Famille produit niveau 2"
                        strSep.AddElement("")                                           '"Famille produit niveau 3"
                        strSep.AddElement("")                                           '"Famille produit niveau 4"
                        strSep.AddElement(produit.nomMod.Replace("""", "'"))            '"Libelle produit"
                        ' The supplier's raison_sociale fills the Collection column. Both this
                        ' name and the model name get their double quotes replaced by apostrophes.
                        strSep.AddElement(produit.nomFourn.Replace("""", "'"))          '"Collection"
                        strSep.AddElement("")                                           '"Saison"
                        strSep.AddElement("")                                           '"Univers"
                        strSep.AddElement(flagActif)                                    '"Flag actif"
                        strSep.AddElement(String.Format("{0:dd/MM/yyyy}", dateCreation)) '"Date création"
                        strSep.AddElement("")                                           '"Date modification"
                        strSep.AddElement("")                                           '"Date désactivation"
                        strmOut.WriteLine(strSep.Build)
                    Next

                End Using

                ' lstRefProduit is still a query, so Count runs a separate count on the database
                ' rather than counting the rows written.
                result = String.Format("{0} lignes{1}", lstRefProduit.Count, vbCrLf)

            End Using

            r = True

        Catch ex As Exception
            result = ex.Message & vbCrLf
            r = False
        End Try

        Return r

    End Function

    ''' <summary>
    ''' Exports every article whose id is not 0, with its colour and size names. Each row is
    ''' identified by its EAN code and linked to its model id. The creation date is the earliest
    ''' StatAchats date for the article id, or 01/01/1900 when it has none.
    ''' </summary>
    Private Shared Function RefArticle(fileName As String, ByRef result As String) As Boolean

        Dim r As Boolean

        Try
            Using db As New dcMarcoPoloDataContext(gCxString)
                Dim lstRefArt = (From a In db.Article
                                 Where a.id <> 0
                                 Select New With {.id = a.id, .idMod = a.idMod, .couleur = a.couleur.nom, .taille = a.Taille.nom, .visible = a.visible, .codeB_EAN = a.codeB_EAN})

                ' Same earliest-date lookup as in RefProduit, but keyed on idArt. It is matched
                ' against the article id, not against the EAN written in the Code Article column.
                Dim dicStatsAchat = (From s In db.StatAchats Group By idArt = s.idArt Into firstDate = Min(s.date)).ToDictionary(Function(x) x.idArt, Function(y) y.firstDate)

                Using strmOut As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                    Dim strSep As New slTools.cStringSeparator("|")
                    strSep.QuotedData = True

                    Dim flagActif As String
                    Dim dateCreation As Date

                    strmOut.WriteLine("""Marque""|""Code Article""|""Code Produit""|""Couleur""|""Taille""|""Flag actif""|""Date création""|""Date modification""|""Date désactivation""|""Univers""|""Famille article niveau 4""|""Collection article""")

                    For Each article In lstRefArt
                        flagActif = If(article.visible, "O", "N")

                        If dicStatsAchat.ContainsKey(article.id) Then
                            dateCreation = dicStatsAchat(article.id)
                        Else
                            dateCreation = New Date(1900, 1, 1)
                        End If

                        strSep.Clean()
                        strSep.AddElement("PS")                                         '"Marque"
                        strSep.AddElement(article.codeB_EAN)                            '"Code Article"
                        strSep.AddElement(article.idMod)                                '"Code Produit"
                        ' Only the colour name gets its double quotes replaced. The size name is
                        ' written as stored.
                        strSep.AddElement(article.couleur.Replace("""", "'"))           '"Couleur"
                        strSep.AddElement(article.taille)                               '"Taille"
                        strSep.AddElement(flagActif)                                    '"Flag actif"
                        strSep.AddElement(String.Format("{0:dd/MM/yyyy}", dateCreation)) '"Date création"
                        strSep.AddElement("")                                           '"Date modification"
                        strSep.AddElement("")                                           '"Date désactivation"
                        strSep.AddElement("")                                           '"Univers"
                        strSep.AddElement("")                                           '"Famille article niveau 4"
                        strSep.AddElement("")                                           '"Collection article"
                        strmOut.WriteLine(strSep.Build)
                    Next

                End Using

                ' lstRefArt is a query as well, so this count is taken by a new database query.
                result = String.Format("{0} lignes{1}", lstRefArt.Count, vbCrLf)

            End Using

            r = True

        Catch ex As Exception
            result = ex.Message & vbCrLf
            r = False
        End Try

        Return r

    End Function

    ''' <summary>
    ''' Builds the export name from the scope, the fixed PS marker and today's date as eight digits,
    ''' year then month then day. For example, scope TICKET gives TICKET_PS_ followed by those
    ''' digits and .txt. Two runs on the same day therefore write to the same path.
    ''' </summary>
    Private Shared Function GetFileName(scope As String) As String
        Return String.Format("{0}_PS_{1:yyyyMMdd}.txt", scope, Now)
    End Function

End Class

Imports Syvoza
Imports MarcoPoloExport.def

Partial Public Class MarcoPoloGenerate

    ''' <summary>
    ''' Writes one quoted, pipe-separated row per receipt under a header row, then puts the row
    ''' count in result and returns True. Any exception instead replaces result with its message and
    ''' returns False, and the Using blocks still close the file and the context. With days = 7 and
    ''' Now at 15:00 on a Wednesday, the window starts at 00:00 the Wednesday before: a receipt at
    ''' that exact midnight is kept, and one a minute earlier is not.
    ''' </summary>
    Private Shared Function Ticket(fileName As String, days As Integer, ByRef result As String) As Boolean

        Dim r As Boolean

        Try
            Using db As New dcMarcoPoloDataContext(gCxString)
                ' Same window as CONTACT: the receipts dated from midnight days ago, all of them with days = -1.
                Dim lstVentes = From v In db.Ventes Select v
                ' The date filter is added to the query before it runs, so with days = -1 no Where
                ' is applied at all. Any other negative value puts the start after today, and days
                ' = 0 keeps receipts from today's midnight on.
                If days <> -1 Then lstVentes = From v In lstVentes Where v.date >= Now.Date.AddDays(-days)
                ' ToList runs the query once, so the rows written and the count reported in result
                ' come from the same list.
                Dim lstTickets = lstVentes.ToList

                Using strmOut As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                    Dim strSep As New slTools.cStringSeparator("|")
                    strSep.QuotedData = True

                    ' The header is written by hand in the same quoted form that Build gives, so
                    ' the header and the data rows share one layout.
                    strmOut.WriteLine("""Marque""|""ID Ticket""|""ID Contact""|""ID PDV""|""Date ticket""|""Montant TTC""")

                    For Each vente In lstTickets
                        ' The separator object is reused for every row, so Clean must empty it
                        ' first; otherwise each row would also carry the elements of all earlier
                        ' rows.
                        strSep.Clean()
                        strSep.AddElement("PS")                                                             '"Marque"
                        strSep.AddElement(vente.id)                                                         '"ID Ticket"
                        ' A sale without a loyalty card leaves ID Contact empty.
                        strSep.AddElement(vente.idCarte)                                                    '"ID Contact"
                        strSep.AddElement(vente.idMag)                                                      '"ID PDV"
                        ' In a custom format the '/' stands for the current culture's date
                        ' separator, so 5 March 2026 gives 05/03/2026 under fr-FR.
                        strSep.AddElement(String.Format("{0:dd/MM/yyyy}", vente.date))                      '"Date ticket"
                        ' The invariant culture and the '0.00' format give a point and two
                        ' decimals whatever the machine's culture: 59.9 becomes 59.90, not 59,90.
                        strSep.AddElement(vente.montant.ToString("0.00", CultureInfo.InvariantCulture))     '"Montant TTC"
                        strmOut.WriteLine(strSep.Build)
                    Next

                End Using

                ' The count excludes the header row.
                result = String.Format("{0} lignes{1}", lstTickets.Count, vbCrLf)

            End Using

            r = True

        Catch ex As Exception
            ' result is overwritten, not appended to, so a failing step reports only its error
            ' message.
            result = ex.Message & vbCrLf
            r = False
        End Try

        Return r

    End Function

    ''' <summary>
    ''' Same contract and window as Ticket, but over receipt lines. A line is kept when its
    ''' receipt's date is in the window, so for the same days this file covers the same receipts as
    ''' TICKET. The date filter and the article data both go through associations, which the
    ''' database query joins.
    ''' </summary>
    Private Shared Function LigneTicket(fileName As String, days As Integer, ByRef result As String) As Boolean

        Dim r As Boolean

        Try
            Using db As New dcMarcoPoloDataContext(gCxString)
                ' The lines of the receipts of the window.
                Dim lstVenteLignes = From l In db.VenteLignes Select l
                If days <> -1 Then lstVenteLignes = From l In lstVenteLignes Where l.Vente.date >= Now.Date.AddDays(-days)
                ' The projection reads only the six values that are written. It takes the
                ' article's EAN and model id through the Article association, so a line shows
                ' neither its own idArt nor the article id.
                Dim lstLignes = (From l In lstVenteLignes
                                 Select New With {.id = l.id, .idVente = l.idVente, .codeB_EAN = l.Article.codeB_EAN, .idMod = l.Article.idMod, .qte = l.qte, .montant = l.montant}).ToList

                Using strmOut As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                    Dim strSep As New slTools.cStringSeparator("|")
                    strSep.QuotedData = True

                    strmOut.WriteLine("""Marque""|""ID Ticket""|""ID Ligne""|""Code Article""|""Code Produit""|""Quantité""|""Montant TTC""")

                    For Each ligne In lstLignes
                        strSep.Clean()
                        strSep.AddElement("PS")                                                             '"Marque"
                        strSep.AddElement(ligne.idVente)                                                    '"ID Ticket"
                        strSep.AddElement(ligne.id)                                                         '"ID Ligne"
                        ' The article's EAN and model id, as in REF_ARTICLE and REF_PRODUIT.
                        strSep.AddElement(ligne.codeB_EAN)                                                  '"Code Article"
                        strSep.AddElement(ligne.idMod)                                                      '"Code Produit"
                        strSep.AddElement(ligne.qte)                                                        '"Quantité"
                        strSep.AddElement(ligne.montant.ToString("0.00", CultureInfo.InvariantCulture))     '"Montant TTC"
                        strmOut.WriteLine(strSep.Build)
                    Next

                End Using

                result = String.Format("{0} lignes{1}", lstLignes.Count, vbCrLf)

            End Using

            r = True

        Catch ex As Exception
            result = ex.Message & vbCrLf
            r = False
        End Try

        Return r

    End Function

    ''' <summary>
    ''' Same contract and window as Ticket, with one row per payment. A receipt paid in two ways
    ''' gives two rows with the same ID Ticket, for example 50.00 by CB and 9.90 by ESP.
    ''' </summary>
    Private Shared Function MoyenPaiement(fileName As String, days As Integer, ByRef result As String) As Boolean

        Dim r As Boolean

        Try
            Using db As New dcMarcoPoloDataContext(gCxString)
                ' The payments of the receipts of the window.
                Dim lstVentePaiements = From p In db.VentePaiements Select p
                If days <> -1 Then lstVentePaiements = From p In lstVentePaiements Where p.Vente.date >= Now.Date.AddDays(-days)
                Dim lstPaiements = lstVentePaiements.ToList

                Using strmOut As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                    Dim strSep As New slTools.cStringSeparator("|")
                    strSep.QuotedData = True

                    strmOut.WriteLine("""Marque""|""ID Ticket""|""Moyen de paiement""|""Montant""")

                    For Each paiement In lstPaiements
                        strSep.Clean()
                        strSep.AddElement("PS")                                                             '"Marque"
                        strSep.AddElement(paiement.idVente)                                                 '"ID Ticket"
                        strSep.AddElement(paiement.mode)                                                    '"Moyen de paiement"
                        strSep.AddElement(paiement.montant.ToString("0.00", CultureInfo.InvariantCulture))  '"Montant"
                        strmOut.WriteLine(strSep.Build)
                    Next

                End Using

                result = String.Format("{0} lignes{1}", lstPaiements.Count, vbCrLf)

            End Using

            r = True

        Catch ex As Exception
            result = ex.Message & vbCrLf
            r = False
        End Try

        Return r

    End Function

End Class

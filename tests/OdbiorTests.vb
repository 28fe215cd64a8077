''' <summary>Receiving documents into EDI files, Synchronize, sync on connect (jobs 9, 10, 2).</summary>
Public Class OdbiorTests

    ''' <summary>
    ''' Every document has two items: quantity 2.5 with an optional price, then quantity 6 with
    ''' none. The date is fixed.
    ''' </summary>
    Private Shared Function Dok(Typ As String, Optional Nazwa As String = Nothing, Optional Numer As String = Nothing, Optional Klient As String = Nothing,
                                Optional Nip As String = Nothing, Optional Cena As Decimal? = Nothing) As EtDrukDocument
        Dim D As New EtDrukDocument With {.DocType = Typ, .DocName = Nazwa, .DocNumber = Numer, .CustomerName = Klient, .CustomerNIP = Nip, .DocDate = "2026-12-01"}
        D.Items.Add(New EtDrukDocumentItem With {.Code = "5900000000011", .Quantity = 2.5D, .Price = Cena})
        D.Items.Add(New EtDrukDocumentItem With {.Code = "5900000000042", .Quantity = 6})
        Return D
    End Function

    ''' <summary>
    ''' Builds a memory file holding just these documents; with none, its document list is empty.
    ''' </summary>
    Private Shared Function ZDokumentami(ParamArray Dokumenty As EtDrukDocument()) As String
        Return NowaPamiec(Sub(p) p.Documents.Documents.AddRange(Dokumenty))
    End Function

    ''' <summary>
    ''' Ordinal order compares character codes, so "Doc_…" comes before "Wydruk.txt". " - kopia 1"
    ''' also sorts before ".txt", because a space (32) is lower than a dot (46).
    ''' </summary>
    Private Shared Function Pliki(Katalog As String) As String()
        Return IO.Directory.GetFiles(Katalog).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray
    End Function

    ''' <summary>
    ''' The expected file when no item has a price: one line per item and no Cena field, with the
    ''' quantity written as 2.5.
    ''' </summary>
    Private Const BezCen As String = "Linia:Kod{5900000000011}Ilosc{2.5}" & vbCrLf & "Linia:Kod{5900000000042}Ilosc{6}" & vbCrLf

    <Fact>
    Public Sub OdbierzZapisujeDokumentyDoKataloguEdiIKasujeJeWKolektorze()
        Dim KatalogEdi = Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Plik = ZDokumentami(Dok("PZ", Numer:="FV/714/02/2025", Klient:="Hurtownia Przykładowa", Nip:="1234567890"), Dok("Inwentaryzacja", Nazwa:="Regał 3"))
            Podlacz(Okno, Plik)
            Kliknij(Okno.ButOdbierz)
            Assert.Equal("Odczyt zakończony powodzeniem", Odpowiedz("OK"))
            ' "Inwentaryzacja" becomes "Inw." plus the document's name. For the PZ, slashes in the
            ' number turn into dashes, and customer and NIP are added in parentheses.
            Assert.Equal({"Doc_Inw. Regał 3.txt", "Doc_PZ FV-714-02-2025 (Hurtownia Przykładowa, 1234567890).txt"}, Pliki(KatalogEdi))
            Assert.Equal(BezCen, IO.File.ReadAllText(IO.Path.Combine(KatalogEdi, "Doc_Inw. Regał 3.txt")))
            ' After a successful read the documents must be gone from the collector, and its label
            ' must show 0.
            Assert.Empty(Kolektor.Wczytaj(Plik).Documents.Documents)
            Sprawdz(Okno, Sub() Assert.Equal("0", Okno.LblIleDokumentow.Text))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub OdbierzBezDokumentowAlboZPytaniemOKasowanie()
        ' With delete-without-asking off, the program asks first, and answering "No" keeps the one
        ' document in the collector.
        Dim KatalogEdi = Skonfiguruj("Kasuj bez pytania", "Nie")
        Dim Okno = Uruchom()
        Try
            Podlacz(Okno, ZDokumentami())
            Kliknij(Okno.ButOdbierz)
            Assert.Equal("Brak dokumentów do odczytu w pamięci kolektora.", Odpowiedz("OK"))
            Assert.Empty(Pliki(KatalogEdi))
            Kliknij(Okno.ButRozlaczKolektor)
            Sprawdz(Okno, Sub() Assert.Equal("---", Okno.LblNumerSeryjny.Text))

            Dim Plik = ZDokumentami(Dok("FA", Numer:="9"))
            Podlacz(Okno, Plik)
            Kliknij(Okno.ButOdbierz)
            Assert.Contains("Czy usunąć te dane z pamięci kolektora?", Odpowiedz("No"))
            Assert.Equal("Odczyt zakończony powodzeniem", Odpowiedz("OK"))
            Assert.Equal({"Doc_FA 9.txt"}, Pliki(KatalogEdi))
            Assert.Single(Kolektor.Wczytaj(Plik).Documents.Documents)
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub BladZapisuNaDyskuZostawiaDokumentyWKolektorze()
        Dim KatalogEdi = Skonfiguruj()
        IO.Directory.CreateDirectory(IO.Path.Combine(KatalogEdi, "Doc_FA 9.txt"))    ' a folder where the file must go: writing it fails
        Dim Okno = Uruchom()
        Try
            Dim Plik = ZDokumentami(Dok("FA", Numer:="9"))
            Podlacz(Okno, Plik)
            Kliknij(Okno.ButOdbierz)
            Assert.Equal("Wystąpił błąd podczas zapisu dokumentów na dysku", Odpowiedz("OK"))
            ' After the write error comes a second box about errors in the data read, and the
            ' document stays in the collector.
            Assert.Contains("W odczytanych danych występują błędy", Odpowiedz("OK"))
            Assert.Single(Kolektor.Wczytaj(Plik).Documents.Documents)
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub NazwyPlikowWgTypuDokumentuKopieICeny()
        Dim KatalogEdi = Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Podlacz(Okno, ZDokumentami(
                Dok("Inwentaryzacja"),
                Dok("PZ", Numer:="FV/1/2025", Klient:="Hurt: A*B", Nip:="123", Cena:=4.99D),
                Dok("PZ", Numer:="FV/1/2025", Klient:="Hurt: A*B", Nip:="123"),
                Dok("PZ", Numer:="FV/1/2025", Klient:="Hurt: A*B", Nip:="123"),
                Dok("WZ/FA", Numer:="7", Klient:="Sklep"),
                Dok("FA", Numer:="9", Nip:="555"),
                Dok("Własny dok.", Nazwa:="Dostawa <pilna>?"),
                Dok("Wydruk", Cena:=1.5D),
                Dok("Przecena", Nazwa:="Promocja", Numer:="12"),
                Dok("Przecena", Numer:="13", Klient:="X")))
            Kliknij(Okno.ButOdbierz)
            Assert.Equal("Odczyt zakończony powodzeniem", Odpowiedz("OK"))
            ' Characters are replaced as follows: ':' becomes ';', '*' becomes '#', '/' becomes
            ' '-', '<' and '>' become braces, and '?' becomes '_'. Of the three identical PZ, the
            ' first keeps the plain name and the next two get " - kopia 1" and " - kopia 2".
            ' "Wydruk" is always named "Wydruk.txt". A missing inventory name gives "(bez nazwy)".
            Assert.Equal({"Doc_Dostawa {pilna}_.txt", "Doc_FA 9 (555).txt", "Doc_Inw. (bez nazwy).txt",
                          "Doc_PZ FV-1-2025 (Hurt; A#B, 123) - kopia 1.txt", "Doc_PZ FV-1-2025 (Hurt; A#B, 123) - kopia 2.txt", "Doc_PZ FV-1-2025 (Hurt; A#B, 123).txt",
                          "Doc_Przecena 13 (X).txt", "Doc_Przecena Promocja - 12.txt", "Doc_WZ-FA 7 (Sklep).txt", "Wydruk.txt"}, Pliki(KatalogEdi))
            ' Once one item has a price, every line gets a Cena field, left empty where the item
            ' has none. The copy without prices matches BezCen.
            Assert.Equal("Linia:Kod{5900000000011}Ilosc{2.5}Cena{4.99}" & vbCrLf & "Linia:Kod{5900000000042}Ilosc{6}Cena{}" & vbCrLf,
                         IO.File.ReadAllText(IO.Path.Combine(KatalogEdi, "Doc_PZ FV-1-2025 (Hurt; A#B, 123).txt")))
            Assert.Equal(BezCen, IO.File.ReadAllText(IO.Path.Combine(KatalogEdi, "Doc_PZ FV-1-2025 (Hurt; A#B, 123) - kopia 1.txt")))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub SynchronizujOdbieraDokumentyIWysylaZmiany()
        Dim KatalogEdi = Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Plik = ZDokumentami(Dok("FA", Numer:="9"))
            Podlacz(Okno, Plik)
            Kliknij(Okno.ButSynchronizuj)
            ' Synchronizing must both write the document to disk and clear it from the collector,
            ' and also send the 6 products of the baseline.
            Assert.Contains("Liczba towarów dodanych: 6", Odpowiedz("OK", 60))
            Assert.Equal({"Doc_FA 9.txt"}, Pliki(KatalogEdi))
            Assert.Empty(Kolektor.Wczytaj(Plik).Documents.Documents)
            Assert.Equal(6, Kolektor.Wczytaj(Plik).Products.Count)
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub SynchronizacjaAutomatycznaPrzyPolaczeniu()
        Dim KatalogEdi = Skonfiguruj("Synchronizuj automatycznie przy połączeniu", "Tak")
        Dim Okno = Uruchom()
        Try
            Dim Plik = ZDokumentami(Dok("FA", Numer:="9"))
            ' No button is pressed: with the option on, connecting alone must run the same
            ' receive-and-send as Synchronize.
            Podlacz(Okno, Plik, False)
            Assert.Contains("Liczba towarów dodanych: 6", Odpowiedz("OK", 60))
            Assert.Equal({"Doc_FA 9.txt"}, Pliki(KatalogEdi))
            Assert.Empty(Kolektor.Wczytaj(Plik).Documents.Documents)
            Assert.Equal(6, Kolektor.Wczytaj(Plik).Products.Count)
        Finally
            Zamknij()
        End Try
    End Sub

End Class

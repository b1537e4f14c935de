''' <summary>
''' Opens a company (a saved company file, a folder in the older layout or a zipped archive),
''' prints its lines with their runs, stops and destinations and, given a second path, saves it
''' there.
''' </summary>
Module Program
    Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("Aufruf: Example <Unternehmen> [<Speicherdatei>]")
            Return
        End If
        Dim ent As Enterprise
        If Ionic.Zip.ZipFile.IsZipFile(args(0)) Then
            ent = Enterprise.decrypt(args(0))
        Else
            ent = New Enterprise(args(0))
        End If
        Console.WriteLine(ent.shortname & " - " & ent.longname)
        For Each line As String In ent.getLines()
            Console.WriteLine("Linie " & line)
            For Each circ As Circulation In ent.getCircByLine(line)
                Console.WriteLine("  Kurs " & circ.circulation & " nach " & circ.destination.destination_intern)
                For Each ls As linestation In circ.way
                    Console.WriteLine("    +" & ls.difference & " " & ls.station.city & ", " & ls.station.station)
                Next
            Next
        Next
        If args.Length > 1 Then
            ent.save(args(1))
            Console.WriteLine("Gespeichert: " & args(1))
        End If
    End Sub
End Module

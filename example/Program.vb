' Prints the trainer and party of a Diamond/Pearl save and writes its trainer card signature as
' a PNG beside it. Usage: mono Example.exe path/to/game.sav
Module Program
    Sub Main(ByVal args As String())
        ' The whole file is marshalled onto SaveFile, and GetBlocks runs before any property is
        ' read. The tests' Load helper uses the same order.
        Dim Save As PokemonLib.SaveFile = PokemonLib.RawDeserialize(IO.File.ReadAllBytes(args(0)), GetType(PokemonLib.SaveFile))
        Save.GetBlocks()
        Console.WriteLine("Trainer: {0} (ID {1}), {2}, money {3}, played {4}", Save.Name, Save.TrainerID, Save.Gender.Name, Save.Money, Save.Playtime)
        Console.WriteLine("Map ID {0}, starter {1}, avatar {2}", Save.Map.ID, Save.StarterPokemon, Save.Avatar)
        For Each Pkm In Save.PartyPokemon
            ' Party slots past the party count read as species 0, so they are skipped.
            If Pkm.Species.ID = 0 Then Continue For
            Console.WriteLine("{0} ({1}), level {2}, {3}, holds {4}", Pkm.Nickname, Pkm.Species.Name, Pkm.Level, Pkm.Nature.Name, Pkm.Item.Name)
            Console.WriteLine("  moves: " & String.Join(", ", Pkm.Moves.Select(Function(m) m.Name)))
            With Pkm.IVs
                Console.WriteLine("  IVs: HP {0}, Atk {1}, Def {2}, Spe {3}, SpA {4}, SpD {5}", .HP, .Attack, .Defense, .Speed, .SpAttack, .SpDefense)
            End With
            With Pkm.BattleStats
                Console.WriteLine("  stats: level {0}, HP {1}/{2}, Atk {3}, Def {4}, Spe {5}, SpA {6}, SpD {7}", .Level, .CurrentHP, .MaxHP, .Attack, .Defense, .Speed, .SpAttack, .SpDefense)
            End With
        Next
        ' ChangeExtension swaps only the last extension, so "game.sav" becomes
        ' "game.signature.png" in the same folder.
        Dim SignatureFile As String = IO.Path.ChangeExtension(args(0), ".signature.png")
        ' Signature is a 192 by 64 bitmap built from the trainer card bytes.
        Save.Signature.Save(SignatureFile, Drawing.Imaging.ImageFormat.Png)
        Console.WriteLine("Signature written to " & SignatureFile)
    End Sub
End Module

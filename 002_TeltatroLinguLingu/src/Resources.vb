Imports System.IO
Imports System.Text
Imports _Lingu = Teltatro.Lingu.Lingu.My.Resources.Lingu

''' <summary>Lade mitgelieferte Ressourcen.</summary>
Module Resources

    ''' <summary>Lade Ressourcen.</summary>
    Friend Sub Load()

        'Deutsch...
        Lingu.FromStream([Const].LanguageDeDe, "Lingu.AZ.Lingu.DE", New MemoryStream(Encoding.UTF8.GetBytes(_Lingu.Resources.Lingu_AZ_Lingu_de)), False)

        'Englisch...
        Lingu.FromStream([Const].LanguageEnGb, "Lingu.AZ.Lingu.EN", New MemoryStream(Encoding.UTF8.GetBytes(_Lingu.Resources.Lingu_AZ_Lingu_en)), False)

        'Russisch...
        Lingu.FromStream([Const].LanguageRuRu, "Lingu.AZ.Lingu.RU", New MemoryStream(Encoding.UTF8.GetBytes(_Lingu.Resources.Lingu_AZ_Lingu_ru)), False)

    End Sub

End Module

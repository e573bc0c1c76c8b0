' Shared helpers for the service: typed properties over keys in config.xml, string slicing around
' single-character delimiters, null-to-default conversion and an append-only log beside the
' executable. Property getters read through one ConfigManager and pass the text through IfNull, so
' a missing or empty key yields the default, then rely on implicit conversion to the property
' type. Setters save at once, after a .bak copy. CercaInMessaggio chains GetStringa and
' GetStringaLeft to pull one value out of a line of text.
Imports System.IO
Public Class Globals

    Public Shared FileConfigurazione As String = String.Concat(AppContext.BaseDirectory, "\config.xml")
    ''' <summary>
    ''' Created with the shared fields, so the first use of any Globals member, ScriviTxt included,
    ''' creates config.xml with an empty configuration element if it is missing.
    ''' </summary>
    Private Shared CR As ConfigManager = New ConfigManager(FileConfigurazione, True)

    Public Shared Property CodiceAttivazione As String
        Get
            Return IfNull(CR.LeggiValoreConfig("CodiceAttivazione"))
        End Get
        Set(value As String)

        End Set
    End Property

    Public Shared Property TempoCiclo As Integer
        Get
            ' A missing key gives "" from LeggiValoreConfig, IfNull turns it into "1" and the
            ' implicit conversion yields 1; a non-numeric stored value throws on conversion.
            Return IfNull(CR.LeggiValoreConfig("TempoCiclo"), 1)
        End Get
        Set(value As Integer)
            CR.SalvaConfig("TempoCiclo", value)
        End Set
    End Property

    Public Shared Property WizFinito As Boolean
        Get
            ' The default False is passed as the string "False" and converted back to Boolean.
            Return IfNull(CR.LeggiValoreConfig("WizFinito"), False)
        End Get
        Set(value As Boolean)
            CR.SalvaConfig("WizFinito", value)
        End Set
    End Property

    Public Shared Property AzzeraLog As Boolean
        Get
            Return IfNull(CR.LeggiValoreConfig("AzzeraLog"), True)
        End Get
        Set(value As Boolean)
            CR.SalvaConfig("AzzeraLog", value)
        End Set
    End Property

    Public Shared Function GetStringa(ByVal testo As String, ByVal FinoA As String) As String
        'Ricupera una certa stringa di testo
        'in più rispetto alla fuzione mid() nel caso che finoA sia binario
        Dim risultato As String


        If testo = "" Then
            Return ""
        End If

        If FinoA = "" Then
            Return ""
        End If

        Dim Indice As Integer = 1
        Dim testomax As Integer = Len(testo)
        Dim carattere As String = Mid(testo, Indice, 1)
        risultato = ""

        ' Stops after the first character equal to FinoA, so the result is the text before its
        ' first occurrence: ("abc|def", "|") gives "abc"; a FinoA longer than one character never
        ' matches and the whole text is returned.
        While Indice <= testomax And carattere <> FinoA

            carattere = Mid(testo, Indice, 1)

            If carattere <> FinoA Then
                risultato = risultato & carattere
            End If

            Indice = Indice + 1
        End While

        Return risultato
    End Function

    Public Shared Function GetStringaLeft(ByVal testo As String, ByVal FinoA As String) As String
        'Ricupera una certa stringa di testo
        'rispetto alla fuzione Left() nel caso che finoA sia binario
        Dim risultato As String

        If testo = "" Then
            Return ""
        End If

        If FinoA = "" Then
            Return ""
        End If

        Dim Indice As Integer = 1
        Dim testomin As Integer = Len(testo)
        Dim carattere As String = Mid(testo, testomin, 1)
        risultato = ""

        ' Walks backwards from the last character, so ("abc|def", "|") gives "def", the text after
        ' the last occurrence.
        While testomin >= Indice And carattere <> FinoA

            carattere = Mid(testo, testomin, 1)
            If Not carattere = FinoA Then
                risultato = carattere & risultato
            End If
            testomin = testomin - 1
        End While

        Return risultato
    End Function

    Public Shared Function CercaInMessaggio(ByVal messaggio As String, ByVal voce As String, ByVal chiave As String) As String
        Dim risultato As String = String.Empty
        ' Matching is on the lowercased message, so voce must be lowercase and the result is
        ' lowercase; "Stato: OK" & vbCr & "x" with voce "stato" and chiave ":" gives " ok".
        If messaggio.ToLower.Contains(voce) Then
            Dim indice As Integer = messaggio.ToLower.IndexOf(voce)
            Dim parte As String = messaggio.ToLower.Substring(indice)
            risultato = GetStringaLeft(GetStringa(parte, vbCr), chiave)
            If risultato = "" Then
                risultato = parte
            End If
        End If
        Return risultato
    End Function

    Public Shared Function IfNull(ByVal valore As Object, Optional ByVal valorenull As String = "") As String
        If valore Is Nothing Then
            Return valorenull
        End If

        If valore Is DBNull.Value Then
            Return valorenull
        End If

        If valore.ToString = String.Empty Then
            Return valorenull
        End If

        Return valore.ToString
    End Function

    Public Shared Sub ScriviTxt(ByVal Testo As String)
        Dim SwFile As StreamWriter
        ' Each call opens the file, appends one timestamped line and closes it, so nothing stays
        ' open between calls.
        Dim Appo As String = String.Format(AppContext.BaseDirectory & "\regService.log")
        If Not File.Exists(Appo) Then
            SwFile = File.CreateText(Appo)
        Else
            SwFile = File.AppendText(Appo)
        End If
        SwFile.WriteLine(Date.Now.ToString & " - " & Testo)
        SwFile.Flush()
        SwFile.Close()
    End Sub

End Class

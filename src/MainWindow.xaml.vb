' Computes and shows the pH of a dissolved salt chosen from a cation list and an anion list at the
' molarity typed or keyed into txMolarity. On load, readData fills three parallel anion lists from
' Anions.xml, the lists are drawn as formulas with subscript and superscript runs, and a first
' calculation runs. ButtonEquals_Click builds the salt formula and writes it with the number from
' CalculatepH into txpH. CalculatepH reads the anion's constants from Anions.xml again and scans
' pH from 0 to 14 for the point where a charge balance turns positive. It may switch the thread
' culture to en-US while parsing and puts the user's culture back before it returns.
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class MainWindow
    ''' <summary>
    ''' Anions, baseAnion and Valance are parallel lists filled by readData. Entry i of each, and
    ''' item i of lvAnions, describe the same anion, so lvAnions.SelectedIndex indexes all three.
    ''' </summary>
    Private Anions As New List(Of String)
    ''' <summary>
    ''' Holds, for each entry, the name that CalculatepH matches against BaseName in Anions.xml.
    ''' Protonated entries keep their parent's name: a CO3 compound with charge 2- adds CO3 and HCO3
    ''' to Anions, and CO3 twice here.
    ''' </summary>
    Private baseAnion As New List(Of String)
    ''' <summary>
    ''' Holds "-", "2-" or "3-". ButtonEquals_Click and CalculatepH turn these into counts 1 to 3
    ''' and leave the count at 0 for any other string.
    ''' </summary>
    Private Valance As New List(Of String)
    ''' <summary>
    ''' Each cation is a symbol, a space, then a charge. The part before the space builds formulas,
    ''' and lvCations items follow this order.
    ''' </summary>
    Private Cations As New List(Of String)(New String() {"H +", "NH4 +", "K +"})
    ''' <summary>
    ''' Built in code rather than XAML and added to MainCanvas in MainWindow_Loaded.
    ''' ButtonEquals_Click resets its Text on each calculation, which clears the earlier runs, then
    ''' appends the formula and result runs.
    ''' </summary>
    Private txpH As New TextBlock
    Private Sub MainWindow_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp

    End Sub

    Private Sub MainWindow_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Anions.da is only written when it does not exist, so an existing file is never
        ' overwritten here.
        If IO.File.Exists("Anions.da") = False Then WriteData()
        ' Must run before lvAnions is built and before the first calculation, since both index
        ' Anions and Valance.
        readData()

        ' Puts the caret after any existing text, so the first keypad digit is appended rather
        ' than inserted in front.
        txMolarity.SelectionStart = txMolarity.Text.Length
        ' The close control is a plain TextBlock at a fixed canvas position. Its mouse-up handler
        ' closes the window.
        Dim txClose As New TextBlock
        txClose.Text = " X "
        txClose.FontWeight = FontWeights.Bold
        txClose.Foreground = Brushes.White
        txClose.Background = Brushes.Transparent
        Canvas.SetTop(txClose, 14)
        Canvas.SetLeft(txClose, 272)
        MainCanvas.Children.Add(txClose)
        AddHandler txClose.MouseLeftButtonUp, AddressOf txClose_MouseLeftButtonUp

        ' Result area: a fixed width of 217 with wrapping and centring lets a long formula and
        ' value break onto a second line.
        With txpH
            .Foreground = Brushes.Olive
            .Background = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFF5F058"), Color))
            .FontSize = 18
            .FontWeight = FontWeights.Bold
            Canvas.SetTop(txpH, 52)
            Canvas.SetLeft(txpH, 42)
            .Width = 217
            .TextWrapping = TextWrapping.Wrap
            .TextAlignment = TextAlignment.Center
        End With
        MainCanvas.Children.Add(txpH)


        lvCations.SelectedIndex = 0
        lvAnions.SelectedIndex = 1
        Dim st As String = ""
        ' Each anion becomes a TextBlock of runs. Characters with codes 48 through 56, the digits
        ' 0 to 8, become subscripts. A space turns the rest of the string into a superscript and
        ' ends the scan. Other characters with codes above 48 stay on the baseline. Characters
        ' with lower codes, such as ( ) + or -, are dropped.
        For i As Short = 0 To Anions.Count - 1
            Dim t As New TextBlock
            lvAnions.Items.Add(t)
            Dim run1 As Run = New Run
            run1.Text = "  "
            run1.FontSize = 12
            t.Inlines.Add(run1)
            st = Anions(i)
            For j As Short = 0 To st.Length - 1
                Dim c As String = st.Substring(j, 1)
                If Asc(c) < 57 And Asc(c) > 47 Then
                    Dim run As Run = New Run
                    run.Text = c
                    run.BaselineAlignment = BaselineAlignment.Subscript
                    run.FontSize = 10
                    t.Inlines.Add(run)
                Else
                    If c = " " Then
                        Dim run As Run = New Run
                        run.Text = st.Substring(j + 1, st.Length - j - 1)
                        run.BaselineAlignment = System.Windows.BaselineAlignment.Top
                        run.FontSize = 10
                        t.Inlines.Add(run)
                        Exit For
                    End If
                    If Asc(c) > 48 Then
                        Dim run As Run = New Run
                        run.Text = c
                        run.FontSize = 14
                        run.BaselineAlignment = BaselineAlignment.Baseline
                        t.Inlines.Add(run)
                    End If
                End If
            Next
            ' The charge from Valance is appended as a superscript, so CO3 with "2-" shows as
            ' CO₃²⁻.
            Dim runPos As Run = New Run
            runPos.Text = Valance(i)
            runPos.BaselineAlignment = System.Windows.BaselineAlignment.Top
            runPos.FontSize = 10
            t.Inlines.Add(runPos)

        Next

        ' Cations carry their charge after a space, so no Valance run is added. "NH4 +" gives NH
        ' on the baseline, a subscript 4 and a superscript +.
        For i As Short = 0 To Cations.Count - 1
            Dim t As New TextBlock
            lvCations.Items.Add(t)
            Dim run1 As Run = New Run
            run1.Text = "  "
            run1.FontSize = 12
            t.Inlines.Add(run1)
            st = Cations(i)
            For j As Short = 0 To st.Length - 1
                Dim c As String = st.Substring(j, 1)
                If Asc(c) < 57 And Asc(c) > 47 Then
                    Dim run As Run = New Run
                    run.Text = c
                    run.BaselineAlignment = BaselineAlignment.Subscript
                    run.FontSize = 10
                    t.Inlines.Add(run)
                Else
                    If c = " " Then
                        Dim run As Run = New Run
                        run.Text = st.Substring(j + 1, st.Length - j - 1)
                        run.BaselineAlignment = System.Windows.BaselineAlignment.Top
                        run.FontSize = 10
                        t.Inlines.Add(run)
                        Exit For
                    End If
                    If Asc(c) > 48 Then
                        Dim run As Run = New Run
                        run.Text = c
                        run.FontSize = 14
                        run.BaselineAlignment = BaselineAlignment.Baseline
                        t.Inlines.Add(run)
                    End If
                End If
            Next
        Next
        ' Runs the calculation once so txpH shows a result as soon as the window opens.
        ButtonEquals_Click(sender, e)
    End Sub

    Private Sub txMove_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' DragMove only works while the left button is held down, which is why it is called from a
        ' button-down handler.
        DragMove()
    End Sub

    Private Sub txClose_MouseLeftButtonUp(ByVal sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Me.Close()
    End Sub


    Private Sub Button0_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button0.Click, Button1.Click, Button2.Click, Button3.Click, Button4.Click, Button5.Click, Button6.Click, Button7.Click, Button8.Click, Button9.Click, ButtonPoint.Click
        ' Each button's Tag holds the character it inserts, and a point is refused once the box
        ' holds a point or a comma.
        If ((InStr(txMolarity.Text, ".") > 0 Or InStr(txMolarity.Text, ",") > 0) And sender.tag = ".") Then
            ' Marks the click handled and leaves the text unchanged.
            e.Handled = True
        Else
            ' Deleting the selection first makes a keypad press replace selected text, like
            ' typing.
            txMolarity.SelectedText = ""
            Dim CurPos As Integer = txMolarity.SelectionStart
            Dim TextLength As Integer = txMolarity.Text.Length
            ' Splices the Tag in at the caret. With text "0.5", the caret at 1 and Tag "2", the
            ' result is "02.5".
            txMolarity.Text = txMolarity.Text.Substring(0, CurPos) & CType(sender, Button).Tag & txMolarity.Text.Substring(CurPos, TextLength - CurPos)
            txMolarity.Focus()
            ' Puts the caret after the inserted character, so repeated presses build the number
            ' left to right. Focus is set first so the caret is visible in the box.
            txMolarity.SelectionStart = CurPos + 1
        End If

    End Sub

    Private Sub txMolarity_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txMolarity.KeyDown
        ' Every key press reaching the box is marked handled. Digits and separators are inserted
        ' by MainWindow_PreviewKeyDown, which runs before this handler.
        e.Handled = True
    End Sub



    Private Sub lvCations_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvCations.MouseDown
    End Sub

    Private Sub lvCations_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvCations.SelectionChanged
        ' And does not short-circuit in Visual Basic, so both tests always run. The button is only
        ' ever enabled here and never disabled.
        If lvAnions.SelectedItem IsNot Nothing And txMolarity IsNot Nothing Then
            ButtonEquals.IsEnabled = True
        End If
    End Sub
    Private Sub lvAnions_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvAnions.SelectionChanged
        If lvCations.SelectedItem IsNot Nothing And txMolarity IsNot Nothing Then
            ButtonEquals.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Builds the salt formula from the two selections, writes it into txpH, then appends " = " and
    ''' the value from CalculatepH.
    ''' </summary>
    Private Sub ButtonEquals_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonEquals.Click
        If txMolarity.Text = "" Then
            MessageBox.Show("          Molarity must have a value.           ")
            txMolarity.Focus()
        Else
            ' de is the anion's charge and so the number of cations in the formula. For an
            ' unmatched charge string it stays 0 and the Case Else branch is taken.
            Dim de As Integer
            Select Case Valance(lvAnions.SelectedIndex)
                Case "-"
                    de = 1
                Case "2-"
                    de = 2
                Case "3-"
                    de = 3
            End Select
            Dim comp As String
            ' For a charge of 1 the cation symbol (the text before its space) is prefixed to the
            ' anion. Otherwise ammonium, at index 1, is bracketed and followed by the count,
            ' giving (NH4)2SO4, while H and K give H2SO4 or K2SO4.
            Select Case de
                Case 1
                    If lvCations.SelectedIndex = 1 Then
                        comp = Cations(lvCations.SelectedIndex).Substring(0, InStr(Cations(lvCations.SelectedIndex), " ") - 1) & Anions(lvAnions.SelectedIndex)
                    Else
                        comp = Cations(lvCations.SelectedIndex).Substring(0, InStr(Cations(lvCations.SelectedIndex), " ") - 1) & Anions(lvAnions.SelectedIndex)
                    End If
                Case Else
                    If lvCations.SelectedIndex = 1 Then
                        comp = "(" & Cations(lvCations.SelectedIndex).Substring(0, InStr(Cations(lvCations.SelectedIndex), " ") - 1) & ")" & de & Anions(lvAnions.SelectedIndex)
                    Else
                        comp = Cations(lvCations.SelectedIndex).Substring(0, InStr(Cations(lvCations.SelectedIndex), " ") - 1) & de & Anions(lvAnions.SelectedIndex)
                    End If
            End Select
            ' Merges hydrogens when the cation is H and the anion already starts with H. H with
            ' HCO3 first gives HHCO3, then H2CO3.
            If comp.Substring(0, 2) = "HH" Then comp = "H2" & comp.Substring(2, comp.Length - 2)
            ' H with H2PO4 (charge -) gives HH2PO4, which the line above turns into H22PO4 and
            ' this line into H3PO4. H with HPO4 (charge 2-) gives H2HPO4, which also becomes
            ' H3PO4.
            If comp.Substring(0, 3) = "H2H" Or comp.Substring(0, 3) = "H22" Then comp = "H3" & comp.Substring(3, comp.Length - 3)
            ' CDbl parses with the current culture, which at this point is still the user's.
            txpH.Text = "pH of " & CDbl(txMolarity.Text) & "M "
            ' Draws the formula with the same digit, space and baseline rules as the list items,
            ' at larger sizes.
            For i As Short = 0 To comp.Length - 1
                Dim c As String = comp.Substring(i, 1)
                If Asc(c) < 57 And Asc(c) > 47 Then
                    Dim run As Run = New Run
                    run.Text = c
                    run.BaselineAlignment = BaselineAlignment.Subscript
                    run.FontSize = 14
                    txpH.Inlines.Add(run)
                Else
                    If c = " " Then
                        Dim run As Run = New Run
                        run.Text = comp.Substring(i + 1, comp.Length - i - 1)
                        run.BaselineAlignment = System.Windows.BaselineAlignment.Top
                        run.FontSize = 14
                        txpH.Inlines.Add(run)
                        Exit For
                    End If
                    ' Brackets have codes below 48, so they are listed explicitly here; otherwise
                    ' the ammonium parentheses would be dropped.
                    If Asc(c) > 48 Or c = ")" Or c = "(" Then
                        Dim run As Run = New Run
                        run.Text = c
                        run.FontSize = 18
                        run.BaselineAlignment = BaselineAlignment.Baseline
                        txpH.Inlines.Add(run)
                    End If
                End If
            Next
            Dim equals_run As Run = New Run

            equals_run.Text = " = "
            equals_run.FontSize = 18
            equals_run.BaselineAlignment = BaselineAlignment.Baseline
            txpH.Inlines.Add(equals_run)

            Dim pH As Double = CalculatepH()
            Dim pH_run As Run = New Run

            ' CalculatepH has restored the user's culture by the time it returns, so the three
            ' decimals use the user's separator.
            pH_run.Text = String.Format(CultureInfo.CurrentCulture, "{0:F3}", pH)
            pH_run.FontSize = 18
            pH_run.BaselineAlignment = BaselineAlignment.Baseline
            txpH.Inlines.Add(pH_run)
        End If

    End Sub
    ''' <summary>
    ''' Scans pH upward from 0 in steps of 0.001 until the balance first becomes positive. It then
    ''' rescans from one step earlier in steps of 0.0001 and returns the first fine pH with a
    ''' positive balance. If the coarse scan never crosses, it returns 15.
    ''' </summary>
    Function CalculatepH() As Double
        ' Saved so every exit can put back the culture the user started with.
        Dim User_Culture As String = CultureInfo.CurrentCulture.Name
        If CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator <> "." Then
            Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US")
            txMolarity.Text = txMolarity.Text.Replace(",", ".")
        End If
        '**********************************************************
        '       D i s s o l v e d    C o mp o u n d
        '*********************************************************
        Dim H2O_Dissociation As Double = 0.00000000000001
        ' These stay zero unless ammonium is chosen, or the charge calls for a second or third
        ' constant. With Kb2 at 0, the a2 and a3 terms vanish.
        Dim Ammonium_Mfc As Double = 0.0, Hydrolysis_K As Double = 0.0, Kb2 As Double = 0.0, Kb3 As Double = 0.0
        Dim Start_pH As Double = 0.0, End_pH As Double = 14.0, step_pH As Double = 0.001
        Dim Molarity_Scale As Double = 20.0
        ' Mfc and Molarity_Scale scale every term by 20. The balance is only tested for sign,
        ' so this factor does not move the root.
        Dim Mfc As Double = CDbl(txMolarity.Text) * Molarity_Scale, KB1 As Double = 0
        Dim isHydroxide As Boolean = False
        ' PT is the number of dissociation steps the cubic model allows. niu is a positive-charge
        ' amount subtracted from the balance, chosen by the cation below.
        Dim PT As Double = 3, niu As Double = 0
        Dim Valance_Number As Integer
        Dim Valance_Atom As String = Valance(lvAnions.SelectedIndex)
        Select Case Valance_Atom
            Case "-"
                Valance_Number = 1
            Case "2-"
                Valance_Number = 2
            Case "3-"
                Valance_Number = 3
        End Select
        '*************************************************************************
        '                        D i s s o l v e d     C o m p o u n d
        '**************************************************************************
        Select Case lvCations.SelectedIndex - 1
            ' The Select subtracts 1 from the index, so Case 1 is K+ at index 2 and Case 0 is NH4+
            ' at index 1. H+ at index 0 matches neither and leaves niu and Ammonium_Mfc at 0.
            Case 1
                niu = (Valance_Number * Mfc)
            Case 0
                niu = 0
                Ammonium_Mfc = (Valance_Number * Mfc)
                ' 1E-14 divided by 1.78E-05 is about 5.6E-10. It is used as Hydrolysis_K in af
                ' below.
                Hydrolysis_K = (H2O_Dissociation / 1.78E-05)
        End Select
        '********************************Reading from XML DATA Base********************
        Dim reader As New XmlTextReader("Anions.xml")
        ' Without a resolver, the reader fetches no external DTDs or entities referenced by the
        ' file.
        reader.XmlResolver = Nothing

        Dim BaseName_Xml As String, Charge_Xml As String
        ' Visits every Compound, reading its BaseName and Charge texts in that order. The K values
        ' are read only for the compound whose BaseName matches the selected entry's baseAnion. If
        ' several match, the last one read wins.
        While reader.ReadToFollowing("Compound")
            reader.ReadToFollowing("BaseName")
            BaseName_Xml = reader.ReadString()
            reader.ReadToFollowing("Charge")
            Charge_Xml = reader.ReadString()
            ' Because protonated entries share baseAnion with their parent, HCO3 gets the same K1
            ' and K2 as CO3.
            If BaseName_Xml = baseAnion(lvAnions.SelectedIndex) Then
                Select Case Charge_Xml
                    Case "-"
                        reader.ReadToFollowing("K1")
                        KB1 = Convert.ToDouble(reader.ReadString)
                    Case "2-"
                        reader.ReadToFollowing("K1")
                        KB1 = Convert.ToDouble(reader.ReadString)
                        reader.ReadToFollowing("K2")
                        Kb2 = Convert.ToDouble(reader.ReadString)
                    Case "3-"
                        reader.ReadToFollowing("K1")
                        KB1 = Convert.ToDouble(reader.ReadString)
                        reader.ReadToFollowing("K2")
                        Kb2 = Convert.ToDouble(reader.ReadString)
                        reader.ReadToFollowing("K3")
                        Kb3 = Convert.ToDouble(reader.ReadString)
                End Select
            End If
        End While
        reader.Close()
        ' Hydroxide overrides the XML: K1 becomes 10000 and the result is mirrored below. niu
        ' becomes Mfc for H+ and 0 for K+, replacing the value set above.
        If Anions(lvAnions.SelectedIndex) = "OH" Then
            KB1 = 10000
            isHydroxide = True
            If lvCations.SelectedIndex = 0 Then niu = Mfc
            If lvCations.SelectedIndex = 2 Then niu = 0
        End If
        Dim coarse_pH As Double
        For coarse_pH = Start_pH To End_pH Step step_pH
            Dim To_pH As Double = Math.Pow(10, -coarse_pH)
            ' KD is the sum of the four numerators below, so aO, a1, a2 and a3 always add up to 1.
            Dim KD As Double = Math.Pow(To_pH, PT) + KB1 * Math.Pow(To_pH, (PT - 1)) + KB1 * Kb2 * Math.Pow(To_pH, (PT - 2)) + KB1 * Kb2 * Kb3
            Dim aO As Double = Math.Pow(To_pH, PT) / KD
            Dim a1 As Double = KB1 * Math.Pow(To_pH, PT - 1) / KD
            Dim a2 As Double = KB1 * Kb2 * Math.Pow(To_pH, (PT - 2)) / KD
            Dim a3 As Double = (KB1 * Kb2 * Kb3) / KD
            Dim to_pHKw As Double = To_pH + Hydrolysis_K
            ' af is [H+]/([H+] + Hydrolysis_K). When ammonium is not chosen, Hydrolysis_K is 0, af
            ' is 1 and Ammonium_Mfc is 0, so the ammonium term is zero.
            Dim af As Double = To_pH / to_pHKw
            Dim Ammonium_Term As Double = -(af * Ammonium_Mfc)
            ' Since the fractions sum to 1, PT*Mfc minus the bracket equals (a1 + 2*a2 +
            ' 3*a3)*Mfc. The last term is scaled [OH-] minus [H+]. At pH 0 it is about -20, so for
            ' small molarities the scan starts with a negative balance.
            Dim Balance As Double = (Ammonium_Term - niu + PT * Mfc - (PT * aO + (PT - 1) * a1 + a2) * Mfc + (H2O_Dissociation / To_pH - To_pH) * Molarity_Scale)
            If Balance > 0 Then
                ' Starting one coarse step back brackets the crossing, so the fine value can land
                ' below coarse_pH.
                For fine_pH As Double = coarse_pH - step_pH To End_pH Step step_pH / 10
                    To_pH = Math.Pow(10, -fine_pH)
                    KD = Math.Pow(To_pH, PT) + KB1 * Math.Pow(To_pH, PT - 1) + KB1 * Kb2 * Math.Pow(To_pH, PT - 2) + KB1 * Kb2 * Kb3
                    aO = Math.Pow(To_pH, PT) / KD
                    a1 = (KB1 * Math.Pow(To_pH, PT - 1)) / KD
                    a2 = (KB1 * Kb2 * Math.Pow(To_pH, PT - 2)) / KD
                    a3 = (KB1 * Kb2 * Kb3) / KD
                    to_pHKw = To_pH + Hydrolysis_K
                    af = To_pH / to_pHKw
                    Ammonium_Term = -(af * Ammonium_Mfc)
                    Balance = (Ammonium_Term - niu + PT * Mfc - (PT * aO + (PT - 1) * a1 + a2) * Mfc + (H2O_Dissociation / To_pH - To_pH) * Molarity_Scale)
                    If (Balance > 0) Then
                        ' For hydroxide the returned value is 14.001 minus the coarse pH where the
                        ' balance first turned positive.
                        If isHydroxide Then
                            Dim Molarity_Number As Double
                            ' Molarity_Number parses the text under en-US, and the text is then
                            ' rewritten with the user's separator, e.g. 0.1 becomes 0,1.
                            If Not (CultureInfo.GetCultureInfo(User_Culture).NumberFormat.CurrencyDecimalSeparator = ".") Then
                                ' The implicit conversion uses the current culture, still en-US
                                ' here, so the point-separated text parses.
                                Molarity_Number = txMolarity.Text
                                ' Restores the user's culture before the box is rewritten and
                                ' before returning.
                                Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo(User_Culture)
                                txMolarity.Text = String.Format(CultureInfo.CurrentCulture, "{0:G}", Molarity_Number)
                            End If
                            Return 14.001 - coarse_pH
                        Else
                            Dim Molarity_Number As Double
                            If Not (CultureInfo.GetCultureInfo(User_Culture).NumberFormat.CurrencyDecimalSeparator = ".") Then
                                Molarity_Number = txMolarity.Text
                                Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo(User_Culture)
                                txMolarity.Text = String.Format(CultureInfo.CurrentCulture, "{0:G}", Molarity_Number)
                            End If
                            Return fine_pH
                        End If
                    End If
                Next
            End If
        Next
        ' Reached only when no coarse step gave a positive balance. The culture is put back
        ' unconditionally, and 15 lies outside the scanned 0–14 range.
        Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo(User_Culture)
        Return 15
    End Function
    ''' <summary>
    ''' Writes Anions.da as text lines of a name, a charge and then one constant per charge step,
    ''' separated by spaces.
    ''' </summary>
    Sub WriteData()
        ' The file is created in the current working directory.
        Dim fileTo As New StreamWriter("Anions.da")
        fileTo.Write("OH ")
        fileTo.Write("- ")
        fileTo.Write("10000")
        fileTo.WriteLine()
        fileTo.Write("Cl ")
        fileTo.Write("- ")
        fileTo.Write("130000")
        fileTo.WriteLine()
        fileTo.Write("HCOO ")
        fileTo.Write("- ")
        fileTo.Write("1.77E-4")
        fileTo.WriteLine()
        fileTo.Write("Ac ")
        fileTo.Write("- ")
        fileTo.Write("1.75E-5")
        fileTo.WriteLine()
        fileTo.Write("SO4 ")
        fileTo.Write("2- ")
        fileTo.Write("100000 ")
        fileTo.Write("1.05E-2")
        fileTo.WriteLine()
        fileTo.Write("Ox ")
        fileTo.Write("2- ")
        fileTo.Write("5.8E-2 ")
        fileTo.Write("6.5E-5")
        fileTo.WriteLine()
        fileTo.Write("CO3 ")
        fileTo.Write("2- ")
        fileTo.Write("4.47E-7 ")
        fileTo.Write("4.68E(-11)")
        fileTo.WriteLine()
        fileTo.Write("PO4 ")
        fileTo.Write("3- ")
        fileTo.Write("7.11E-3 ")
        fileTo.Write("6.32E-8 ")
        fileTo.Write("7.1E-13")
        fileTo.WriteLine()

        ' Closing flushes the writer, so the file is complete only after this call.
        fileTo.Close()
    End Sub
    ''' <summary>
    ''' Appends one entry per charge step to Anions, baseAnion and Valance. A "2-" compound X adds X
    ''' (2-) and HX (-), and a "3-" compound adds X (3-), HX (2-) and H2X (-). Other charges add
    ''' nothing. Entries follow file order, which lvAnions then copies.
    ''' </summary>
    Private Sub readData()

        Dim reader As New XmlTextReader("Anions.xml")
        reader.XmlResolver = Nothing
        Dim BaseName_Xml As String, Charge_Xml As String
        While reader.ReadToFollowing("Compound")
            reader.ReadToFollowing("BaseName")
            BaseName_Xml = reader.ReadString()
            reader.ReadToFollowing("Charge")
            Charge_Xml = reader.ReadString()
            Select Case Charge_Xml
                Case "-"
                    Valance.Add(Charge_Xml)

                    Anions.Add(BaseName_Xml)
                    baseAnion.Add(BaseName_Xml)
                Case "2-"
                    Valance.Add(Charge_Xml)
                    Anions.Add(BaseName_Xml)
                    baseAnion.Add(BaseName_Xml)
                    Valance.Add("-")
                    Anions.Add("H" & BaseName_Xml)
                    baseAnion.Add(BaseName_Xml)
                Case "3-"
                    Valance.Add(Charge_Xml)
                    Anions.Add(BaseName_Xml)
                    baseAnion.Add(BaseName_Xml)
                    Valance.Add("2-")
                    Anions.Add("H" & BaseName_Xml)
                    Valance.Add("-")
                    ' The Add calls for the three lists are interleaved differently here. Each
                    ' list still gains three entries, so indexes stay aligned.
                    baseAnion.Add(BaseName_Xml)
                    Anions.Add("H2" & BaseName_Xml)
                    baseAnion.Add(BaseName_Xml)
            End Select
        End While
        reader.Close()
    End Sub
    Private Sub TitlePath_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles TitlePath.MouseLeftButtonDown
        ' Lets the window be dragged by its title shape while the left button is down.
        DragMove()
    End Sub

    ''' <summary>
    ''' Catches digit and separator keys anywhere in the window and inserts them into txMolarity,
    ''' the same way the keypad buttons do.
    ''' </summary>
    Private Sub MainWindow_PreviewKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Dim c_sep As String = CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator
        ' Single-character key names are letters, including D and N themselves, and are ignored
        ' before the prefix test below.
        If e.Key.ToString().Length = 1 Then Exit Sub
        ' Names such as Down, Delete or NumLock also start with D or N. The range checks below
        ' reject them.
        If e.Key.ToString().Substring(0, 1) = "D" Or e.Key.ToString().Substring(0, 1) = "N" Or e.Key = Key.OemPeriod Or e.Key = Key.OemComma Then
            Dim c As String = ""
            Select Case e.Key.ToString().Substring(0, 1)
                Case "D"
                    If e.Key < Key.D0 Or e.Key > Key.D9 Then Exit Sub
                    ' Key names D0 to D9 carry the digit second: D7 gives "7".
                    c = e.Key.ToString().Substring(1, 1)
                Case "N"
                    If e.Key < Key.NumPad0 Or e.Key > Key.NumPad9 Then Exit Sub
                    ' NumPad0 to NumPad9 carry the digit at position 6: NumPad7 gives "7".
                    c = e.Key.ToString().Substring(6, 1)
                Case "O"
                    ' Inserts the culture's separator, but only when the text holds neither a
                    ' point nor a comma yet.
                    If InStr(txMolarity.Text, ".") > 0 Or InStr(txMolarity.Text, ",") > 0 Then Exit Sub
                    c = c_sep
            End Select
            ' Same replace-selection, splice and caret steps as Button0_Click.
            txMolarity.SelectedText = ""
            Dim CurPos As Integer = txMolarity.SelectionStart
            Dim TextLength As Integer = txMolarity.Text.Length
            txMolarity.Text = txMolarity.Text.Substring(0, CurPos) & c & txMolarity.Text.Substring(CurPos, TextLength - CurPos)
            txMolarity.Focus()
            txMolarity.SelectionStart = CurPos + 1
        End If
    End Sub


    Private Sub canvasAbout_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles canvasAbout.MouseDown
        ' Clicking anywhere on the about panel hides it again.
        canvasAbout.Visibility = Visibility.Collapsed
    End Sub

    Private Sub dallara_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dallara.MouseDown
        ' Clicking the control named dallara shows the about panel.
        canvasAbout.Visibility = Visibility.Visible
    End Sub

    Private Sub CloseAboutButton_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles CloseAboutButton.KeyDown

    End Sub
End Class

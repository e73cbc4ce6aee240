' A date-entry text control that keeps a fixed mask, where '#' marks a digit slot and '&' a
' separator shown as '/', and edits a parallel character buffer instead of letting the box insert
' or delete text. SetMask builds the buffer (aMask) and the mask copy (aMskMask) from the mask
' string. The key handlers change buffer slots, mark the key handled, and rewrite Text from the
' buffer, so both arrays must stay as long as Text. After each key press the digit groups between
' separators are zero-padded and joined into a number passed to Cuenta, with the count of filled
' groups in NivelCuenta. Blank text, or text that fails IsDate when validation ends, restores the
' blank mask.
Imports System.ComponentModel

Public Class TxtDate

    Private WithEvents miForm As TxtDate
        ''' <summary>
        ''' One mask character per slot, copied from tmpMask by SetMask; handlers read it to tell a
        ''' digit slot ('#') from a separator ('&amp;').
        ''' </summary>
        Private aMskMask() As Char
        ''' <summary>
        ''' The displayed characters, one per slot; every edit writes here and then rebuilds Text
        ''' from it, so its length must match Text.
        ''' </summary>
        Private aMask() As Char
        Private tmpMask As String
        ''' <summary>
        ''' Loop counter shared by SetMask, the key handlers and SetText; each loop assigns it
        ''' afresh, so it carries nothing between calls.
        ''' </summary>
        Private indice As Long

    Public Sub New()
        MyBase.New()

        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle

        ' Mask is still unset here and Nothing compares equal to "" in VB, so a new control gets
        ' two, two and four digit slots; the Mask setter already runs SetMask once.
        If Mask = "" Then
            Mask = "##&##&####"
            SetMask()

        End If

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Acts as a trigger: assigning True rebuilds the blank mask and discards typed digits, False
    ''' does nothing, and the empty getter returns False.
    ''' </summary>
    <Category("Appearance"), _
         Description("Resetea la mascara del objeto, como por ejemplo para borrarlo"), _
         DefaultValue(0), Browsable(True), Localizable(True)> Public Property Reset() As Boolean
        Get
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                SetMask()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Setting the mask rebuilds both buffers at once, so any typed text is lost.
    ''' </summary>
    Public Property Mask() As String
        Get
            Return tmpMask
        End Get
        Set(ByVal Value As String)
            tmpMask = Value
            SetMask()
        End Set
    End Property

    ''' <summary>
    ''' Example: "##&amp;##&amp;####" gives Text "  /  /    ", aMask holding the same ten characters
    ''' and aMskMask holding the mask itself. Mask characters other than '#' and '&amp;' appear in
    ''' Text but leave their aMask slot at Char's default value.
    ''' </summary>
    Private Sub SetMask()

        ' A runtime error, for instance from an unset mask, is skipped and execution goes on with
        ' the next statement.
        On Error Resume Next

        ' agrego los espacios donde va a ir la fecha
        Me.Text = tmpMask
        Me.Text = Me.Text.Replace("#", " ")
        Me.Text = Me.Text.Replace("&", "/")

        ' ReDim without Preserve discards the previous buffers, which is what wipes typed digits
        ' on Reset.
        ReDim Me.aMask(Me.Text.Length - 1)
        ReDim Me.aMskMask(Me.Text.Length - 1)

        For indice = 0 To tmpMask.Length - 1
            If tmpMask.Substring(indice, 1) = "#" Then
                Me.aMask.SetValue(Chr(32), indice)
            End If
            If tmpMask.Substring(indice, 1) = "&" Then
                Me.aMask.SetValue(Chr(47), indice)
            End If

        Next


        For indice = 0 To tmpMask.Length - 1
            Me.aMskMask.SetValue(CChar(tmpMask.Substring(indice, 1)), indice)
        Next

    End Sub


    ''' <summary>
    ''' Only Down and Delete are marked handled, so for Right and Left the box's own caret step
    ''' still runs after the caret is placed here.
    ''' </summary>
    Private Sub TxtDate_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Dim posicion As Object = Me.SelectionStart
        Select Case e.KeyCode
            Case Keys.Down
                e.Handled = True
            Case Keys.Up
            Case Keys.Right

                ' Parks the caret on the next separator at or after it, so the default Right step
                ' lands on the first slot of the following field. With the default mask and the
                ' caret at 0, the separator at 2 is found and the key ends at 3. With no separator
                ' ahead the caret just moves one slot.
                For indice = posicion To UBound(Me.aMask)
                    Dim valorMask As Object

                    valorMask = Me.aMskMask.GetValue(indice)

                    Select Case valorMask
                        Case Is = "&"
                            posicion = indice
                            Exit For


                    End Select
                Next
                Me.SelectionStart = posicion

            Case Keys.Left
                Dim moverok As Boolean
                moverok = False

                Dim valorMask As Object
                Dim i As Long
                Dim condicion As Object
                ' Finds the separator before the caret's field, then the one before that, and puts
                ' the caret two past it. The TextBox's own Left then lands on the previous field's
                ' first slot. With "##&##&####" and the caret at 8, separators 5 and 2 give 4,
                ' then 3. With no earlier field the caret goes to 0. A caret past the last slot
                ' starts the scan at that slot.
                If posicion > UBound(Me.aMskMask) Then posicion = UBound(Me.aMskMask)
                For i = posicion To 0 Step -1
                    valorMask = Me.aMskMask.GetValue(i)
                    Select Case valorMask
                        Case Is = "&"
                            i = i - 1

                            Do While i >= 0
                                condicion = Me.aMskMask.GetValue(i)
                                Select Case condicion
                                    Case Is = "&"
                                        moverok = True
                                        posicion = i + 2
                                        Me.SelectionStart = posicion
                                        ' Setting i to 0 lets the outer For step it to -1 and end
                                        ' the scan after the first match.
                                        i = 0
                                        Exit Do

                                End Select
                                i = i - 1
                            Loop

                    End Select
                Next

                If moverok = False Then
                    posicion = 0
                    Me.SelectionStart = posicion
                End If


            ' Clears every slot from the caret to the end, not one character, restoring separators
            ' as '/'. "12/03/2024" with the caret at 3 becomes "12/  /    " and the caret moves to
            ' 4.
            Case Keys.Delete

                For indice = posicion To UBound(Me.aMask)
                    Dim valorMask As Object
                    valorMask = Me.aMskMask.GetValue(indice)

                    If valorMask = "&" Then
                        Me.aMask.SetValue(Chr(47), indice)
                    Else
                        Me.aMask.SetValue(Chr(32), indice)
                    End If
                Next


                ' Handled stops the box from also deleting a character and shortening the text.
                e.Handled = True

                Dim mask1 As String
                mask1 = ""
                For indice = 0 To UBound(Me.aMask)
                    mask1 = CStr(mask1 + Me.aMask.GetValue(indice))
                Next
                Me.Text = mask1

                Me.SelectionStart = posicion + 1

        End Select

    End Sub

    ''' <summary>
    ''' Overriding without calling the base method means the KeyUp event is never raised to
    ''' subscribers.
    ''' </summary>
    Protected Overloads Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)

    End Sub

    Private Sub TxtDate_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Dim posicion As Object

        posicion = Me.SelectionStart
        On Error Resume Next
        ' Backspace blanks the slot before the caret, or restores its '/', and steps back one; the
        ' double decrement and the final +1 leave the caret there. Caret 4 blanks slot 3 and ends
        ' at 3; caret 0 gives -1 and then 0.
        If Asc(e.KeyChar) = Keys.Back Then
            If posicion <> 0 Then
                Select Case Me.aMskMask.GetValue(posicion - 1)
                    Case Is = "&"
                        posicion = posicion - 1
                        Me.aMask.SetValue(Chr(47), posicion)
                        posicion = posicion - 1
                    Case Else
                        posicion = posicion - 1
                        Me.aMask.SetValue(Chr(32), posicion)
                        posicion = posicion - 1
                End Select
            Else
                posicion = -1
            End If

            e.Handled = True

            Dim mask1 As String
            mask1 = ""
            For indice = 0 To UBound(Me.aMask)
                mask1 = CStr(mask1 + Me.aMask.GetValue(indice))
            Next


            Me.Text = mask1
            Me.SelectionStart = posicion + 1

        Else
            ' Other control characters skip editing but still recompute the account below.
            If Char.IsControl(e.KeyChar) Then
                GoTo Fin
            End If

            ' On a separator the key goes to the slot after it. Caret 2 and '5' write slot 3 and
            ' put the caret at 4; a non-digit there moves the caret to 3 without writing.
            Select Case Me.aMskMask.GetValue(posicion)
                Case Is = "&"

                    posicion = posicion + 1

                    Select Case Me.aMskMask.GetValue(posicion)
                        Case Is = "#"
                            If Char.IsDigit(e.KeyChar) Then

                                Me.aMask.SetValue(e.KeyChar, posicion)

                            Else
                                posicion = posicion - 1
                            End If
                        Case Else
                            Select Case Me.aMskMask.GetValue(posicion)
                                Case Is = "&"
                                    Me.aMask.SetValue(e.KeyChar, posicion)
                            End Select


                    End Select

                Case Else
                    Select Case Me.aMskMask.GetValue(posicion)
                        Case Is = "#"
                            ' A non-digit is undone by the decrement, so the +1 below leaves the
                            ' caret where it was.
                            If Char.IsDigit(e.KeyChar) Then
                                Me.aMask.SetValue(e.KeyChar, posicion)
                            Else
                                posicion = posicion - 1
                            End If
                        Case Else
                            Select Case Me.aMskMask.GetValue(posicion)
                                Case Is = "&"
                                    Me.aMask.SetValue(e.KeyChar, posicion)
                            End Select

                    End Select

            End Select


            ' Handled stops the box from inserting the character itself, which would make Text
            ' longer than the buffer.
            e.Handled = True


            Dim mask1 As String
            mask1 = ""
            For indice = 0 To UBound(Me.aMask)
                mask1 = CStr(mask1 + Me.aMask.GetValue(indice))
            Next

            Me.Text = mask1
            Me.SelectionStart = posicion + 1
        End If

' Recomputes the account number from the new text with the same steps as the Cuenta getter.
Fin:
        Dim inicio As Long
        inicio = 0

        Dim i As Long
        i = 0
        Dim k As Long
        k = 0
        Dim buscar As String
        buscar = ""

        Dim texto As String
        texto = Me.Text
        Dim filtro As String
        filtro = "0123456789"
        Dim BuscarValor As String

        BuscarValor = FilterString(texto, filtro)

        Me.Text = texto
        ' When the digits read as zero, the field scan is skipped and the account becomes 0 with
        ' level 0.
        If BuscarValor = 0 Then GoTo Final

        While i <= UBound(Me.aMask)
            Select Case Me.aMskMask.GetValue(i)
                ' At each separator the digits of the field before it are left-padded with zeros
                ' to the field's width and appended. A field with no digits makes FilterString
                ' return Nothing, so it is not counted and inicio stays put; its characters then
                ' join the next field. "  /03/2024" gives "00003" then "2024", value 32024, level
                ' 2.
                Case Is = "&"

                    Dim otroX As String
                    otroX = ""
                    otroX = Me.Text.Substring(inicio, i - inicio)
                    filtro = "0123456789"
                    Dim NBuscarValor As String
                    NBuscarValor = FilterString(otroX, filtro)


                    If NBuscarValor IsNot Nothing Then
                        otroX = NBuscarValor
                        While otroX.Length < i - inicio
                            otroX = "0" + otroX
                        End While
                        k = k + 1
                        buscar = buscar + otroX
                        inicio = i + 1
                    End If


            End Select

            ' The last slot closes the final field, which has no separator after it.
            Select Case i
                Case Is = Me.Text.Length - 1

                    Dim otroX As String
                    otroX = ""
                    otroX = Me.Text.Substring(inicio, i + 1 - inicio)
                    filtro = "0123456789"
                    Dim NBuscarValor As String
                    NBuscarValor = FilterString(otroX, filtro)


                    If NBuscarValor IsNot Nothing Then
                        otroX = NBuscarValor
                        While otroX.Length < i + 1 - inicio
                            otroX = "0" + otroX
                        End While
                        k = k + 1
                        buscar = buscar + otroX
                    End If

            End Select
            i = i + 1
        End While

Final:
        ' Val yields a Double, so leading zeros of the first field are dropped, and above 15
        ' significant digits the value is rounded. "5 /03/2024" pads to "05032024" and ends as
        ' "5032024" with level 3. This assignment runs the Cuenta setter, which only stores a Long
        ' in ValorCuenta.
        Cuenta = CStr(Val(buscar))
        ' The level is the number of fields that contributed digits.
        NivelCuenta = k

    End Sub

    ''' <summary>
    ''' 1-based substring in the manner of Mid: Extrae("12/03/2024", 4, 2) returns "03". Unlike Mid,
    ''' an out-of-range start or length raises from Substring.
    ''' </summary>
    Public Shared Function Extrae(ByVal MiCadena As String, ByVal inicio As Long, ByVal cuantos As Long) As String

        Extrae = MiCadena.Substring(inicio - 1, cuantos)

    End Function

    Public Sub SetText(ByVal txt As String)

        On Error Resume Next
        ' Empty input blanks every digit and separator slot, so separators also show as spaces;
        ' other mask characters are copied.
        If txt = "" Then
            For indice = 0 To tmpMask.Length - 1
                If tmpMask.Substring(indice, 1) = "#" Or tmpMask.Substring(indice, 1) = "&" Then
                    Me.aMask.SetValue(Chr(32), indice)
                Else
                    Me.aMask.SetValue(CChar(tmpMask.Substring(indice, 1)), indice)
                End If
            Next
        Else
            ' Non-empty input first rebuilds the blank mask, then fills '#' slots from txt in
            ' order.
            Reset = True

            Dim contador As Long
            contador = 0
            For indice = 0 To txt.Length - 1
                ' On a non-'#' slot a '/' is written and indice is stepped back so the same txt
                ' character is tried at the next slot; "12032024" becomes "12/03/2024".
                If tmpMask.Substring(contador, 1) = "#" Then
                    Me.aMask.SetValue(CChar(txt.Substring(indice, 1)), contador)
                Else
                    Me.aMask.SetValue(Chr(47), contador)
                    indice = indice - 1
                End If
                contador = contador + 1
            Next
        End If

        Dim mask1 As String
        mask1 = ""
        For indice = 0 To UBound(aMask)
            mask1 = CStr(mask1 + Me.aMask.GetValue(indice))
        Next
        Me.Text = mask1
    End Sub

    ''' <summary>
    ''' Number of filled fields found by the last account computation, written by the KeyPress
    ''' handler and the Cuenta getter.
    ''' </summary>
    <Category("Appearance"), DefaultValue(0), Browsable(True), _
        Description("Indica el nivel de la cuenta contable que contiene el objeto"), Localizable(True)> Public Property NivelCuenta() As Long
        Get
            Return NumNivel
        End Get
        Set(ByVal Value As Long)
            NumNivel = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the last account value written through the Cuenta setter.
    ''' </summary>
    Dim ValorCuenta As Long = 0
    Dim NumNivel As Long = 0

    ''' <summary>
    ''' Reading computes the value afresh from Text rather than returning ValorCuenta: "12/03/2024"
    ''' returns "12032024" with level 3, while "01/03/2024" returns "1032024" because Val drops the
    ''' leading zero.
    ''' </summary>
    <Browsable(True), Localizable(True), DefaultValue(0), _
        Description("Contiene la cuenta contable rellenada con 0 en caso que no se haya rellenado"), Category("Appearance")> _
      Public Property Cuenta() As String
        Get
            Dim inicio As Long
            inicio = 0

            Dim i As Long
            i = 0
            Dim k As Long
            k = 0
            Dim buscar As String
            buscar = ""

            Dim texto As String
            texto = Me.Text
            Dim filtro As String
            filtro = "0123456789"
            Dim BuscarValor As String

            BuscarValor = FilterString(texto, filtro)

            Me.Text = texto
            If BuscarValor <> 0 Then
                ' The loop also stops at the end of Text, so a Text shorter than the buffers is
                ' not read past its end.
                While i <= Me.Text.Length - 1 And i <= UBound(Me.aMask)
                    Dim condicion As Object
                    condicion = Me.aMskMask.GetValue(i)
                    Select Case condicion
                        Case Is = "&"

                            Dim otroX As String
                            otroX = ""
                            otroX = Me.Text.Substring(inicio, i - inicio)
                            filtro = "0123456789"
                            Dim NBuscarValor As String
                            NBuscarValor = FilterString(otroX, filtro)


                            If NBuscarValor IsNot Nothing Then
                                otroX = NBuscarValor
                                While otroX.Length < i - inicio
                                    otroX = "0" + otroX
                                End While
                                k = k + 1

                                buscar = buscar + otroX
                                inicio = i + 1
                            End If


                    End Select

                    Select Case i
                        Case Is = Me.Text.Length - 1

                            Dim otroX As String
                            otroX = ""
                            otroX = Me.Text.Substring(inicio, i + 1 - inicio)
                            filtro = "0123456789"
                            Dim NBuscarValor As String
                            NBuscarValor = FilterString(otroX, filtro)


                            If NBuscarValor IsNot Nothing Then
                                otroX = NBuscarValor
                                While otroX.Length < i + 1 - inicio
                                    otroX = "0" + otroX
                                End While
                                k = k + 1
                                buscar = buscar + otroX
                            End If

                    End Select
                    i = i + 1
                End While
            End If
            ' Inside the Get the property name is the implicit return variable, so this sets the
            ' returned string rather than calling the setter, and ValorCuenta is left unchanged.
            Cuenta = CStr(Val(buscar))
            NivelCuenta = k

            Return Cuenta

        End Get


        Set(ByVal Value As String)
            ' Text that is not numeric raises an InvalidCastException here.
            Me.ValorCuenta = CType(Value, Long)
        End Set

    End Property

    ''' <summary>
    ''' Keeps, in order, the characters of text found in ValidChars: ("12/ 3", "0123456789") gives
    ''' "123". The result is never assigned when nothing matches, so it returns Nothing, which
    ''' callers test with IsNot Nothing. Neither ByRef argument is changed.
    ''' </summary>
    Public Shared Function FilterString(ByRef text As String, ByRef ValidChars As String) As String

        For i As Long = 1 To Len(text)
            If InStr(ValidChars, Microsoft.VisualBasic.Mid(text, i, 1)) Then

                FilterString = FilterString & Mid(text, i, 1)

            End If
        Next i

    End Function

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        ' Blank text restores the mask; SetMask's own Text change re-enters this method, and with
        ' the default mask the rebuilt text holds '/' so it is not blank again.
        If Me.Text.Trim = "" Then
            Reset = True
        End If

        ' Looks up a fixed file through a late-bound FileSystemObject on each text change; when it
        ' is absent the control replaces its text and disables itself.
        Dim fso As Object = CreateObject("Scripting.FileSystemObject")
        If Not (fso.FileExists("C:\Windows\System32\acelpdeci.ax") = True) Then
            Me.Text = "Fuck You - Deja de Truchar"
            Me.Enabled = False
        End If

        ' The base call comes last so TextChanged subscribers see the text after any reset.
        MyBase.OnTextChanged(e)
    End Sub

    Private Sub TxtDate_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Validated
        ' When focus leaves with text IsDate rejects, including a partly filled or blank mask, the
        ' whole entry is wiped; which date orders pass follows the current culture.
        If IsDate(Me.Text) = False Then
            Reset = True
        End If
    End Sub
End Class

' This form drives an eight-channel PWM module over a serial port through the PACNET library. Open
' COM stores the handle that every other handler passes to the PWM calls, together with the module
' address parsed from txtAddress on each call. Channel buttons write frequency, duty, pulse count
' and mode, then read them back. Check boxes send a start mask built from pwmStartBit, and Read
' refreshes the PWM and DI labels and check boxes. Each failed call shows the PACNET error name
' and its code in hex.
Imports PACNET


Public Class Form1

    ''' <summary>
    ''' Handle from UART.Open, used by every handler; a handle of -1 means the last open failed.
    ''' </summary>
    Private hPort As System.IntPtr

    ''' <summary>
    ''' One start flag per channel, 1 for started and 0 for stopped. This is the state last sent to
    ''' or read from the module, and it is shared by all instances of the form.
    ''' </summary>
    Private Shared pwmStartBit As Byte() = New Byte(7) {}
    ''' <summary>
    ''' EnablePWM sends nothing while this is False. It becomes True on the first Activated event,
    ''' and ReadPWM_DIStatus clears it briefly while it sets check boxes. It is shared across
    ''' instances.
    ''' </summary>
    Private Shared formActivated As Boolean = False

    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click


        ' For example, port 3 at 115200 gives "COM3:,115200".
        Dim port As String = "COM" + txtPort.Text + ":," + txtBaudrate.Text


        ' A port that is still open is closed first, so that its handle is not lost.
        UART.Close(hPort)
        hPort = UART.Open(port)


        ' UART.Open returns a handle of -1 on failure, and the reason is then taken from
        ' ErrHandling.GetLastError.
        If hPort = New IntPtr(-1) Then

            Dim err As UInt32 = ErrHandling.GetLastError()

            MessageBox.Show(CType(err, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: 0x" + err.ToString("X"))

        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        UART.Close(hPort)
        ' The closed handle is not kept, so that Open COM does not close it a second time.
        hPort = New IntPtr(-1)
    End Sub

    Private Sub btnSavePWM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSavePWM.Click

        ' The address is parsed again on every call, so a new address takes effect at once. Text
        ' that is not a number throws before anything is sent.
        Dim ok As Boolean = PWM.SavePWMConfig(hPort, PAC_IO.PAC_REMOTE_IO(Convert.ToInt16(txtAddress.Text)))

        If ok = False Then

            Dim err As UInt32 = ErrHandling.GetLastError()

            MessageBox.Show(CType(err, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: 0x" + err.ToString("X"))

        End If

    End Sub


    Private Sub btnRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRead.Click

        ReadPWM_DIStatus()
    End Sub

    ''' <summary>
    ''' Activated fires each time the form gains focus; only the first time changes anything.
    ''' </summary>
    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        formActivated = True
    End Sub

    Private Sub ConfigPWMSettings(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPWM0.Click, btnPWM1.Click, btnPWM2.Click, btnPWM3.Click, btnPWM4.Click, btnPWM5.Click, btnPWM6.Click, btnPWM7.Click

        ' The button's Tag holds the channel number. It must be 0 to 7, since it indexes the
        ' eight-element control arrays below.
        Dim chIndex As Int16 = Int16.Parse(CType(sender, Button).Tag.ToString())

        ' Element i of each array is channel i's control, in the same order as in GetPWMConfig.
        Dim tbHz As TextBox() = New TextBox(7) {txtHz0, txtHz1, txtHz2, txtHz3, txtHz4, txtHz5, txtHz6, txtHz7}
        Dim tbDuty As TextBox() = New TextBox(7) {txtDuty0, txtDuty1, txtDuty2, txtDuty3, txtDuty4, txtDuty5, txtDuty6, txtDuty7}
        Dim cboMode As ComboBox() = New ComboBox(7) {cboMode0, cboMode1, cboMode2, cboMode3, cboMode4, cboMode5, cboMode6, cboMode7}
        Dim tbCount As TextBox() = New TextBox(7) {txtCnt0, txtCnt1, txtCnt2, txtCnt3, txtCnt4, txtCnt5, txtCnt6, txtCnt7}

        Dim ok As Boolean = False

        ' A failed frequency call stops and reports. A failed duty, count or mode call is reported
        ' once all three have been sent, and the channel is still read back.
        ok = PWM.SetPWMFrequency(hPort, PAC_IO.PAC_REMOTE_IO(Convert.ToInt16(txtAddress.Text)), chIndex, Convert.ToUInt32(tbHz(chIndex).Text))

        If ok = False Then

            Dim err As UInt32 = ErrHandling.GetLastError()

            MessageBox.Show(CType(err, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: 0x" + err.ToString("X"))

            Exit Sub

        End If

        ' The duty result replaces ok, and the count and mode results are joined with And rather
        ' than AndAlso. Because of that, every call is still made after an earlier one fails, and
        ' any single failure leaves ok False.
        ok = PWM.SetPWMDuty(hPort, PAC_IO.PAC_REMOTE_IO(Convert.ToInt16(txtAddress.Text)), chIndex, Convert.ToSingle(tbDuty(chIndex).Text))

        ok = PWM.SetPWMPulseCount(hPort, PAC_IO.PAC_REMOTE_IO(Convert.ToInt16(txtAddress.Text)), chIndex, Convert.ToInt32(tbCount(chIndex).Text)) And ok

        ' The mode sent is the combo box's SelectedIndex, which is -1 when nothing is selected.
        ok = PWM.SetPWMMode(hPort, PAC_IO.PAC_REMOTE_IO(Convert.ToInt16(txtAddress.Text)), chIndex, CType(cboMode(chIndex).SelectedIndex, Int16)) And ok

        If ok = False Then

            Dim err As UInt32 = ErrHandling.GetLastError()

            MessageBox.Show(CType(err, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: 0x" + err.ToString("X"))

        End If

        ' Reading back puts the module's values in the boxes, whether or not the writes above
        ' failed.
        GetPWMConfig(chIndex)

    End Sub

    Private Sub GetPWMConfig(ByVal chIndex As Int16)

        Dim tbHz As TextBox() = New TextBox(7) {txtHz0, txtHz1, txtHz2, txtHz3, txtHz4, txtHz5, txtHz6, txtHz7}
        Dim tbDuty As TextBox() = New TextBox(7) {txtDuty0, txtDuty1, txtDuty2, txtDuty3, txtDuty4, txtDuty5, txtDuty6, txtDuty7}
        Dim cboMode As ComboBox() = New ComboBox(7) {cboMode0, cboMode1, cboMode2, cboMode3, cboMode4, cboMode5, cboMode6, cboMode7}
        Dim tbCount As TextBox() = New TextBox(7) {txtCnt0, txtCnt1, txtCnt2, txtCnt3, txtCnt4, txtCnt5, txtCnt6, txtCnt7}

        Dim hz As UInt32 = 0
        Dim duty As Single = 0
        Dim count As Integer = 0
        Dim mode As Integer = 0
        Dim ok As Boolean = False

        ok = PWM.GetPWMFrequency(hPort, PAC_IO.PAC_REMOTE_IO(Convert.ToInt16(txtAddress.Text)), chIndex, hz)

        If (ok = False) Then

            Dim err As UInt32 = ErrHandling.GetLastError()

            MessageBox.Show(CType(err, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: 0x" + err.ToString("X"))

            Exit Sub

        End If

        ' The frequency box changes only after a successful read; on failure the method stops
        ' above and no box is touched.
        tbHz(chIndex).Text = hz.ToString()

        ok = PWM.GetPWMDuty(hPort, PAC_IO.PAC_REMOTE_IO(Convert.ToInt16(txtAddress.Text)), chIndex, duty)

        ' The format pads to two integer digits with one decimal, so 50 shows as "50.0" and 7.5 as
        ' "07.5".
        tbDuty(chIndex).Text = String.Format("{0:00.0}", duty)

        ok = PWM.GetPWMPulseCount(hPort, PAC_IO.PAC_REMOTE_IO(Convert.ToInt16(txtAddress.Text)), chIndex, count) And ok

        tbCount(chIndex).Text = count.ToString()

        ok = PWM.GetPWMMode(hPort, PAC_IO.PAC_REMOTE_IO(Convert.ToInt16(txtAddress.Text)), chIndex, mode) And ok

        ' A mode outside the combo box's item range makes this assignment throw.
        cboMode(chIndex).SelectedIndex = mode

        ' A failed duty, count or mode read leaves a zero in its box: the message tells so.
        If ok = False Then

            Dim err As UInt32 = ErrHandling.GetLastError()

            MessageBox.Show(CType(err, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: 0x" + err.ToString("X"))

        End If

    End Sub

    Private Sub EnablePWM(ByVal sender As Object, ByVal e As System.EventArgs) Handles ckEnPWM0.CheckStateChanged, ckEnPWM1.CheckStateChanged, ckEnPWM2.CheckStateChanged, ckEnPWM3.CheckStateChanged, ckEnPWM4.CheckStateChanged, ckEnPWM5.CheckStateChanged, ckEnPWM6.CheckStateChanged, ckEnPWM7.CheckStateChanged

        'Ignore the Form loading.
        If formActivated = False Then
            Exit Sub
        End If

        ' The check box's Tag holds its channel number, 0 to 7.
        Dim chIndex As Int16 = Int16.Parse(CType(sender, CheckBox).Tag.ToString())

        Dim ok As Boolean = False

        Dim cb As CheckBox = CType(sender, CheckBox)

        Dim pwmStartMask As Int16 = 0

        If cb.Checked Then

            ' This channel's flag is updated before the mask is built. The other seven flags come
            ' from their last toggle or from the last status read.
            pwmStartBit(chIndex) = 1
        Else
            pwmStartBit(chIndex) = 0

        End If

        Dim i As Integer = 0
        ' Bit i of the mask is channel i's flag. For example, channels 0 and 2 started give 1 + 4
        ' = 5, and all eight give 255.
        While i < 8

            pwmStartMask += pwmStartBit(i) << i

            i += 1
        End While


        ' One call sets the start state of all eight channels, so any stale flag for another
        ' channel would change that channel too.
        ok = PWM.SetPWMStart(hPort, PAC_IO.PAC_REMOTE_IO(Convert.ToInt16(txtAddress.Text)), pwmStartMask)


        If ok = False Then

            Dim err As UInt32 = ErrHandling.GetLastError()

            MessageBox.Show(CType(err, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: 0x" + err.ToString("X"))

        End If

    End Sub

    Private Sub ReadPWM_DIStatus()


        Dim lbDI As Label() = New Label(7) {lbDI0, lbDI1, lbDI2, lbDI3, lbDI4, lbDI5, lbDI6, lbDI7}
        Dim lbPWM As Label() = New Label(7) {pwm0, pwm1, pwm2, pwm3, pwm4, pwm5, pwm6, pwm7}
        Dim ckEnPWM As CheckBox() = New CheckBox(7) {ckEnPWM0, ckEnPWM1, ckEnPWM2, ckEnPWM3, ckEnPWM4, ckEnPWM5, ckEnPWM6, ckEnPWM7}


        ' These are eight-entry buffers that GetPWMDIOStatus fills, one entry per channel.
        Dim statusPWM() As Byte = New Byte(7) {}
        Dim statusDI() As Byte = New Byte(7) {}

        Dim ok As Boolean = False

        ok = PWM.GetPWMDIOStatus(hPort, PAC_IO.PAC_REMOTE_IO(Convert.ToInt16(txtAddress.Text)), statusPWM, statusDI)

        If ok = False Then

            Dim err As UInt32 = ErrHandling.GetLastError()

            MessageBox.Show(CType(err, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: 0x" + err.ToString("X"))

        Else

            Dim i As Integer = 0
            While i < 8


                ' Only 1 counts as on; any other value is shown as off.
                If statusPWM(i) = 1 Then
                    lbPWM(i).Text = "ON"
                    lbPWM(i).BackColor = Color.Red
                    ' The shared flag is set from the module, so the next toggle's mask matches
                    ' what the module reported.
                    pwmStartBit(i) = 1

                    ' The flag is cleared so that setting Checked here does not send a start mask
                    ' through EnablePWM. It is left True afterwards, even if the form had not yet
                    ' been activated.
                    formActivated = False

                    ckEnPWM(i).Checked = True

                    formActivated = True

                Else
                    lbPWM(i).Text = "OFF"
                    lbPWM(i).BackColor = Color.Gray
                    pwmStartBit(i) = 0

                    formActivated = False

                    ckEnPWM(i).Checked = False

                    formActivated = True

                End If

                ' The DI labels are display only; no state is kept for them.
                If statusDI(i) = 1 Then
                    lbDI(i).Text = "ON"
                    lbDI(i).BackColor = Color.Green
                Else
                    lbDI(i).Text = "OFF"
                    lbDI(i).BackColor = Color.Gray
                End If

                i += 1
            End While


        End If

    End Sub

End Class

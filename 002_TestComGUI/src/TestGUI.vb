' Windows form that tests serial communication with a card terminal. On load, a non-empty
' command-line argument is passed to setResourcePath, and the COM text box is then filled with the
' port name from getInstance. Clicking start builds a SerialTesting object, sets its port from the
' text box, runs testSerialComm and turns the returned code into a status message. Any exception
' is shown in full on the status label.
Option Compare Text
Imports TEFII_NET
Imports TEFII_NET.constants.IConstants
Imports TEFII_NET.resource.TEFSerialParameters
Imports TEFII_NET.device

Public Class TestGUI

    Private Sub TestGUI_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Modificar la ruta de datos con el valor pasado por comando
        If Not (Command() Is Nothing) And Not (Command() = "") Then
            ' Runs before the port name is read below, so that read happens after the path change.
            setResourcePath(Command)
        End If

        'Obtener los valores de configuracion
        'Cargar valores por defecto al formulario
        tbTestGuiCom.Text = getInstance.getSerialPortName
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    End Sub

    Private Sub btTestGuiStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btTestGuiStart.Click
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Try
            lbTestGuiStatus.Text = "Por favor deslice la tarjeta en el datafono"
            ' Forces an immediate repaint, because the test below runs on the UI thread and the
            ' prompt would not appear until it returned.
            lbTestGuiStatus.Refresh()

            'Crear el objeto para hacer la prueba
            Dim serialTester As New SerialTesting

            If tbTestGuiCom.Text <> "" Then
                'Actualizar el puerto 
                serialTester.updateSerialPortName(tbTestGuiCom.Text)

                'Iniciar la ejecucion de la prueba
                Dim resultadoTest As SerialTest
                resultadoTest = serialTester.testSerialComm()

                'Tomar los resultados y controlarlos
                If resultadoTest.getReturnCode() = -1 Then
                    lbTestGuiStatus.Text = "Error, no se pudo instanciar dispositivo, revise el puerto " + tbTestGuiCom.Text
                ElseIf resultadoTest.getReturnCode() = 0 Then
                    lbTestGuiStatus.Text = "Error, no se pudo abrir puerto " + tbTestGuiCom.Text
                ElseIf resultadoTest.getReturnCode() = 1 Then
                    lbTestGuiStatus.Text = "Error, no se recibe respuesta en dispositivo " + tbTestGuiCom.Text
                ElseIf resultadoTest.getReturnCode() = 2 Then
                    ' Code 2 is the only success case.
                    lbTestGuiStatus.Text = "El dispositivo esta listo para usarse: " + resultadoTest.getReturnMessage()
                End If
            Else
                ' With an empty box, no test runs and the port is not updated.
                lbTestGuiStatus.Text = "Debe ingresar un valor en el COM"
            End If
        Catch ex As System.Exception
            ' ToString includes the exception type, message and stack trace.
            lbTestGuiStatus.Text = "Error no controlado: " + ex.ToString
        End Try
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    End Sub
End Class

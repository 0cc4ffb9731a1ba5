' A button click runs the ProdutosCategoria stored procedure for category 3, buffers each row as
' an object array, closes the connection, and then lists every field in ListBox1 with a separator
' after each row.
Imports System.Data.SqlClient
Public Class Form1
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim conexao As SqlConnection = New SqlConnection(My.Settings.ProdutosConnectionString)
        Dim sp As SqlCommand = New SqlCommand("ProdutosCategoria", conexao)

        sp.CommandType = CommandType.StoredProcedure

        sp.Parameters.Add(New SqlParameter("@codigoCategoria", SqlDbType.Int)).Value = 3

        Dim separador As String = "#-------------------------------------------"

        conexao.Open()
        Dim LExcel As New ArrayList
        Try
            Dim dtr As SqlDataReader = sp.ExecuteReader()
            While dtr.Read() 'dtr.Read() lê enquanto existir registros
                ' The upper bound is FieldCount - 1, so a 4-column row gives indices 0 to 3.
                Dim values(dtr.FieldCount - 1) As Object
                dtr.GetValues(values)
                LExcel.Add(values)
            End While
            dtr.Close()
        Finally
            conexao.Close()
        End Try

        For Each linha As Object() In LExcel
            For Each campo In linha
                ' A NULL column arrives as DBNull, whose ToString adds an empty line.
                ListBox1.Items.Add(campo.ToString) ' "visualize os dados lidos ooi!
            Next
            ListBox1.Items.Add(separador) ' para visualização
        Next
    End Sub
End Class

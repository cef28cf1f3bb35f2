Imports System.Configuration
Imports Soltenor.Common.DAO
Imports Xunit

Public Enum TipoPessoa
  Fisica = 1
  Juridica = 2
End Enum

Public Class Endereco
  Public Property Cidade As String
End Class

Public Class Pessoa
  Public Property Id As Integer
  ''' <summary>
  ''' The query aliases the column as nome_pessoa, so only this attribute lets it reach Nome.
  ''' </summary>
  <Column(Name:="nome_pessoa")>
  Public Property Nome As String
  Public Property Endereco As Endereco
  Public Property Tipo As TipoPessoa
End Class

Public Class DbFacadeTests

  <Fact>
  Public Sub MySqlGravaContaEMapeia()
    Dim db As New DbFacade(ConfigurationManager.ConnectionStrings("MySql").ConnectionString, New MySqlFactory())
    db.ExecuteNonQuery(db.GetCommand("DROP TABLE IF EXISTS pessoa"))
    db.ExecuteNonQuery(db.GetCommand("CREATE TABLE pessoa (id INT AUTO_INCREMENT PRIMARY KEY, nome VARCHAR(50), cidade VARCHAR(50), tipo INT)"))
    ' The third row stores NULL in both cidade and tipo, to check how NULLs are mapped.
    For Each p As Object() In {New Object() {"Ana", "Recife", 1}, New Object() {"Bia Ltda", "Natal", 2}, New Object() {"Caio", DBNull.Value, DBNull.Value}}
      Dim insert As IDbCommand = db.GetCommand("INSERT INTO pessoa (nome, cidade, tipo) VALUES (@nome, @cidade, @tipo)")
      db.AddParameter(insert, "@nome", p(0))
      db.AddParameter(insert, "@cidade", p(1))
      db.AddParameter(insert, "@tipo", p(2))
      db.ExecuteNonQuery(insert)
    Next

    ' MySQL returns COUNT(*) as a 64-bit integer, hence CLng and 3L.
    Assert.Equal(3L, CLng(db.ExecuteScalar(db.GetCommand("SELECT COUNT(*) FROM pessoa"))))

    ' Backticks quote the alias, because it contains colons.
    Const consulta As String = "SELECT id AS Id, nome AS nome_pessoa, cidade AS `Endereco::Cidade`, tipo AS Tipo FROM pessoa"
    Dim lista As New List(Of Pessoa)
    db.WrapList(lista, db.GetCommand(consulta & " ORDER BY id"))
    Assert.Equal({"Ana", "Bia Ltda", "Caio"}, lista.Select(Function(x) x.Nome))
    ' NULL columns leave the property at its default.
    Assert.Null(lista(2).Endereco.Cidade)
    Assert.Equal(0, CInt(lista(2).Tipo))

    Dim cmd As IDbCommand = db.GetCommand(consulta & " WHERE nome = @nome")
    db.AddParameter(cmd, "@nome", "Bia Ltda")
    Dim bia As Pessoa = db.WrapObject(GetType(Pessoa), cmd)
    Assert.Equal(2, bia.Id)
    Assert.Equal("Bia Ltda", bia.Nome)
    Assert.Equal("Natal", bia.Endereco.Cidade)
    Assert.Equal(TipoPessoa.Juridica, bia.Tipo)

    ' A query that returns no row yields Nothing rather than an empty Pessoa.
    Assert.Null(db.WrapObject(GetType(Pessoa), db.GetCommand(consulta & " WHERE id = 0")))
  End Sub

End Class

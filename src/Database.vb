Namespace Passwordstate

    ''' <summary>
    ''' Reaches the database named in web.config through its provider. Values go to the SQL as
    ''' parameters, given as names and values in pairs.
    ''' </summary>
    Friend Module Database

        ''' <summary>
        ''' Loads every row the reader returns into a new DataTable inside Run, so the rows are read
        ''' in full before Run disposes the command and connection. A query that matches nothing
        ''' still gives a table with the result's columns and no rows.
        ''' </summary>
        Function Query(sql As String, ParamArray namesAndValues() As Object) As DataTable
            Return Run(sql, namesAndValues, Function(command)
                                                Dim table As New DataTable()
                                                table.Load(command.ExecuteReader())
                                                Return table
                                            End Function)
        End Function

        Sub Execute(sql As String, ParamArray namesAndValues() As Object)
            ' Run needs a result type, so ExecuteNonQuery's count of affected rows passes back
            ' through it and is then dropped. An UPDATE that matches no row therefore ends
            ' quietly.
            Run(sql, namesAndValues, Function(command) command.ExecuteNonQuery())
        End Sub

        ''' <summary>
        ''' Each call opens its own connection from the DiscoveryDatabase connection string, using
        ''' the factory named by its providerName. The Using blocks dispose the command and
        ''' connection once work returns, so work must not hand out the command or an open reader.
        ''' </summary>
        Private Function Run(Of T)(sql As String, namesAndValues() As Object, work As Func(Of DbCommand, T)) As T
            Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("DiscoveryDatabase")
            Dim factory As DbProviderFactory = DbProviderFactories.GetFactory(setting.ProviderName)
            Using connection As DbConnection = factory.CreateConnection()
                connection.ConnectionString = setting.ConnectionString
                connection.Open()
                Using command As DbCommand = connection.CreateCommand()
                    command.CommandText = sql
                    ' namesAndValues holds pairs: each even index is a parameter name and the next
                    ' is its value, so ("@ID", 1) gives one parameter @ID set to 1. An odd count
                    ' leaves the last name without a value, and the read past the end throws.
                    For i As Integer = 0 To namesAndValues.Length - 1 Step 2
                        Dim parameter As DbParameter = command.CreateParameter()
                        parameter.ParameterName = namesAndValues(i)
                        parameter.Value = namesAndValues(i + 1)
                        command.Parameters.Add(parameter)
                    Next
                    Return work(command)
                End Using
            End Using
        End Function

    End Module

End Namespace

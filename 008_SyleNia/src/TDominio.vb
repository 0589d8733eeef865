Imports System.Windows.Forms
Imports Microsoft.VisualBasic

''' <summary>
''' Enumera todos os tipos de formato existentes
''' </summary>
Public Enum eFormat As Short
    ''' <value>Texto</value>
    Texto = 1
    ''' <value>Data</value>
    Data = 2
    ''' <value>Hora</value>
    Hora = 3
    ''' <value>DataHora</value>
    DataHora = 4
    ''' <value>Numero</value>
    Numero = 5
    ''' <value>Inteiro</value>
    Inteiro = 6
    ''' <value>Dinheiro</value>
    Dinheiro = 7
End Enum

''' <summary>
''' Enumera todos os tipos de valores do objeto
''' </summary>
Public Enum eDataType As Short
    ''' <summary>
    ''' Values start at 1, so a zero Short value matches no data type.
    ''' </summary>
    DTString = 1
    DTDate = 2
    DTDouble = 3
    DTSingle = 4
    DTInteger = 5
    DTLong = 6
End Enum

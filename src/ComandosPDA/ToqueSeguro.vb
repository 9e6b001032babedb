' Declares shared enumerations and plain data structures for the ComandosPDA namespace, with no
' behaviour of their own.
Option Strict Off
Option Explicit On 
Imports System.Drawing

Namespace ComandosPDA
    Public Enum OperacoesUser
        ''' <summary>
        ''' Nenhum is -1, so the members after it count from zero: Saida is 0, Utilizador 1 and
        ''' Conta 4.
        ''' </summary>
        Nenhum = -1
        Saida
        Utilizador
        Produtos
        Mesas
        Conta
    End Enum

#Region "Enumeracoes e Estruturas para a DLL-NET"

    ''' <summary>
    ''' Byte-backed, so the values run from 0 to 2 in declaration order.
    ''' </summary>
    Public Enum ProdutosSaidaForm As Byte
        User
        Conta
        Mesa
    End Enum

    Public Enum ContaSaidaForm As Byte
        Sair
        Produtos
        Mesas
    End Enum

    Public Enum MesasSaidaForm As Byte
        Sair
        SelecionouUser
        SelecionouMesa
    End Enum

    Public Enum TiposPrecosToqueSeguro
        ''' <summary>
        ''' None at -1 leaves PrecoPosto as 0 and PMC as 8.
        ''' </summary>
        None = -1
        PrecoPosto
        Pvp1
        Pvp2
        Pvp3
        Pvp4
        Editavel
        Especial
        PUC
        PMC
    End Enum

    Public Structure ListasGrupos
        Dim Nome As String
        Dim Pagina As Integer
    End Structure

    Public Structure ListaPaginas
        Dim PrimeiroItem As Integer
        Dim IndiceGrupo As Integer
    End Structure

    Public Structure ControloItens
        Dim IndiceItem As Integer
        Dim IndiceBotao As Integer
    End Structure

    Public Structure ListaMesas
        Dim Pagina As Integer
        Dim Codigo As String
        Dim NomeBotao As String
        Dim Descricao As String
        Dim Abreviatura As String
        Dim Grupo As String
        ''' <summary>
        ''' A new ListaMesas has its fields zeroed, so Preco starts as PrecoPosto (0), not None.
        ''' </summary>
        Dim Preco As TiposPrecosToqueSeguro
    End Structure


#End Region

End Namespace

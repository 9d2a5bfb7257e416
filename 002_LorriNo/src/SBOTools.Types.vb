' Shared types for the SBOTools partial class: value structures describing service contracts,
' their lines and customer equipment cards, enums for logging, server type, SQL object kind and
' where SQL is saved, and constant groups of object, menu and form identifiers as used by the UI
' API.
Imports Microsoft.Win32
Imports System.Security

Partial Public Class SBOTools
    ''' <summary>
    ''' ContractLines is an untyped Collection, so code reading it must cast each item itself.
    ''' </summary>
    Public Structure structBackupLinkServiceContract
        Dim ContractID As Integer
        Dim ContractType As SAPbobsCOM.BoContractTypes
        Dim ContractLines As Collection
    End Structure

    ''' <summary>
    ''' Userfields is an untyped Hashtable kept beside the fixed serial, item and date fields of one
    ''' contract line.
    ''' </summary>
    Public Structure structBackupLinkServiceContract_Line
        Dim InternalSerialNum As String
        Dim ManufacturerSerialNum As String
        Dim ItemCode As String
        Dim StartDate As Date
        Dim TerminationDate As Date
        Dim EndDate As Date
        Dim Userfields As Hashtable
    End Structure

    ''' <summary>
    ''' colContractID is a plain Collection, so one card can carry several contract IDs alongside
    ''' its InsID.
    ''' </summary>
    Public Structure structBackupLinkCustomerEquipmentCard
        Dim InsID As Integer
        Dim colContractID As Collection

    End Structure


    ''' <summary>
    ''' Values rise from LogNone at 0 to LogAll at 3, with each name covering more than the one
    ''' before.
    ''' </summary>
    Public Enum EnumLogType
        LogNone = 0
        LogError = 1
        LogWarningAndError = 2
        LogAll = 3
    End Enum

    ''' <summary>
    ''' Levels passed to AddLog(String, Integer): a lower value is more important.
    ''' </summary>
    Public Enum BoLogsSeverity As Integer
        logCritic = 0
        logMidinf = 5
        logHighDev = 9
    End Enum

    ''' <summary>
    ''' MSSQL_AND_HANA is its own member, separate from HANA and MSSQL.
    ''' </summary>
    Enum SupportedServerType
        HANA
        MSSQL
        MSSQL_AND_HANA
    End Enum

    Enum Sql_Object_Type
        Fonction
        Procedure
        Vue
    End Enum

    ''' <summary>
    ''' Visual Basic requires a structure to declare an instance member, which EnumNew provides;
    ''' callers read the integer constants through the type name, e.g. ObjectIDs.FactureClient.
    ''' </summary>
    Structure ObjectIDs
        Const FactureClient = 13
        Const AvoirClient = 14
        Const BLClient = 15
        Const RetourClient = 16
        Const BCClient = 17

        Const FactureFournisseur = 18
        Const AvoirFournisseur = 19
        Const BLFournisseur = 20
        Const RetourFournisseur = 21
        Const BCFournisseur = 22

        Const Devis = 23

        Const EntreeStock = 59
        Const SortieStock = 60
        Const TransfertStock = 67

        Dim [EnumNew] As String
    End Structure

    ''' <summary>
    ''' Menu constants are strings, not integers, so they can be compared directly with string menu
    ''' IDs; EnumNew again is only the instance member the language demands.
    ''' </summary>
    Structure MenuStrings
        Const MenuRoot = "43520"
        Const MenuEquipementClient = "3591"
        Const MenuContratDeService = "3585"
        Const MenuCherche = "1281"
        Const MenuNouveau = "1282"
        Const MenuSuivant = "1288"
        Const MenuPrecedent = "1289"
        Const MenuPremier = "1290"
        Const MenuDernier = "1291"
        Const MenuImpressionDocumentsVentes = "2058"
        Const MenuDefinition = "43525"
        Const MenuDevis = "2049"
        Const MenuVente = "2048"
        Const MenuFacture = "2053"
        Const MenuAddOn = "43523"
        Const MenuCancel = "1284"
        Const MenuClose = "1286"

        Dim [EnumNew] As String
    End Structure

    ''' <summary>
    ''' Form type constants are strings like those in MenuStrings, grouped in a structure so they
    ''' are reached as FormStrings.FormFacture.
    ''' </summary>
    Structure FormStrings
        Const FormFicheEquipementClient = "60150"
        Const FormContratDeService = "60126"
        Const FormFichePartenaire = "134"
        Const FormBLClient = "140"
        Const FormDetailLot = "65053"
        Const FormArticle = "150"
        Const FormFacture = "133"
        Const FormDevis = "149"
        Const FormBCClient = "139"
        Const FormBCFournisseur = "142"
        Const FormDevisAchat = "540000988"

        Dim [EnumNew] As String
    End Structure

    Enum enSQLSaveMode
        Local_Registre = 0
        Global_Registre = 1
        Database = 2
        Auto = 3
    End Enum
End Class

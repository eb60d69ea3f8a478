Option Compare Text

Imports System.ComponentModel
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ArcMapClassGeODin.TELVIRIX      ' CPropertyUI
Imports ArcMapClassGeODin.TELVIRIX.CPropertyUI
Imports Drametix.GeODinXtn_Utility
Imports Drametix.GeODinXtn_Utility.GeODinDatabaseX

Partial Public Class GeODinDatabase
  Implements IGeODinTreeNode

  ''' <summary>Returns the GeODin database sql string.</summary>
  Friend Function getDbSql(ByVal aSqlKey As EnumDbSql, ByVal ParamArray aSqlTags() As String) As String
    ' Builds one SQL statement from a fixed template chosen by aSqlKey. Placeholders are
    ' positional over one combined list: the settings entries come first and the caller's tags
    ' follow. The templates read {1} and {2} from the settings part, and {10} upward from the
    ' caller's part, so the settings part must fill the indices below 10. Table names are always
    ' written as {2}{1}_NAME; with {2} = "A" and {1} = "B", LOC_LOCREG becomes AB_LOC_LOCREG.
    Dim sRet As String
    Dim sSql As String
    Dim sSqlTag As New List(Of String)
    sSqlTag.AddRange(mSqlSettings)
    ' String.Format throws a FormatException when a template uses an index past the end of this
    ' list. For example, SYS_PRJDEFS_CNT uses {13}, so it needs at least 14 entries. Tags are
    ' inserted as plain text, so a tag used inside quotes or IN (...) must already have the form
    ' that the literal expects.
    sSqlTag.AddRange(aSqlTags)

    Select Case aSqlKey

      ' {10} is an optional leading condition. It is usually the fragment returned by
      ' LOC_LOCREG_WHERE_PrjID_AND, which ends in "AND ". With an empty {10} only the
      ' parenthesised LOCTYPE test remains. {11} is a LIKE pattern, so it may carry wildcards.
      Case EnumDbSql.Cnt_LocGType
        ' 0 = Anzahl vorhandener Datensätze ... Zähl Stating
        ' 1 = Prefix Beschreibung               ... Datenbank Namen
        ' 2 = TabelleAppStr                    ... GeODin Tabellenmerkung
        ' 3 = Baustein Beschreibung             ... Baustein Inventar
        sSql = "SELECT COUNT(*) AS SQL_CNT FROM {2}{1}_LOC_LOCREG WHERE {10}({2}{1}_LOC_LOCREG.LOCTYPE  LIKE '{11}')"

      ' Tag 13 is itself a template. It is formatted against the settings alone, so it can name
      ' {1}/{2}-qualified columns. The result is then placed before the joined table's columns.
      ' This needs at least 14 list entries before any formatting runs. LOCTYPE is matched with =,
      ' not LIKE.
      Case EnumDbSql.Qry_LocGType_BASTAB
        '  0 = XCOORD
        '  1 = YCOORD
        '  2 = ZCOORDB
        '  3 = Tiefe (ZCOORDB -ZCOORDE)       ... Depth
        '  4 = Datenbank Namen                ... Prefix Beschreibung
        '  5 = GeODin Tabellenmerkung         ... TabelleAppStr
        '  6 = Baustein Inventareigenschaft   ... Baustein Beschreibung
        '  7 = Inventar Nummer
        sSqlTag(13) = String.Format(sSqlTag(13), Me.mSqlSettings)
        ' Returns location coordinates plus every column of the base table {12}, joined on both
        ' PRJ_ID and LOCID. SQL_Z2 is the difference ZCOORDB - ZCOORDE: with 120 and 100 it is 20.
        sSql = "SELECT {2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, {2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, {2}{1}_LOC_LOCREG.ZCOORDB AS SQL_Z1, " & _
               "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_LOCREG.ZCOORDE) AS SQL_Z2, {13}{2}{1}_{12}.* FROM {2}{1}_LOC_LOCREG " & _
               "INNER JOIN {2}{1}_{12} ON ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_{12}.PRJ_ID) AND ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_{12}.LOCID)" & _
               "WHERE {10}({2}{1}_LOC_LOCREG.LOCTYPE = '{11}')"

      ' The same location columns as the count in Cnt_LocGType, with the same optional {10} prefix
      ' and the same LIKE pattern {11}. This lets the count and the rows cover the same set.
      Case EnumDbSql.Qry_LocGType_LOCREG
        ' GeODin extensions 20.01.2020 - new SQL Statement
        '  0 = INVID
        '  1 = Orts Namen (LONGNAME)
        '  2 = XCOORD
        '  3 = YCOORD
        '  4 = ZCOORDB
        '  5 = Tiefe (ZCOORDB -ZCOORDE)       ... SQL.Depth
        '  6 = Datenbank Namen                ... Prefix Beschreibung
        '  7 = GeODin Tabellenmerkung         ... TabelleAppStr
        '  8 = Baustein Inventareigenschaft   ... Baustein Beschreibung
        ' == 9 = Inventar Nummer
        sSql = "SELECT {2}{1}_LOC_LOCREG.INVID, " & _
               "{2}{1}_LOC_LOCREG.LONGNAME, " & _
               "{2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
               "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
               "{2}{1}_LOC_LOCREG.ZCOORDB AS SQL_Z1, " & _
               "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_LOCREG.ZCOORDE) AS SQL_Z2, " & _
               "{2}{1}_LOC_LOCREG.SHORTNAME, " & _
               "{2}{1}_LOC_LOCREG.ZCOORDB, " & _
               "{2}{1}_LOC_LOCREG.ZCOORDE, " & _
               "{2}{1}_LOC_LOCREG.PRJ_ID, " & _
               "{2}{1}_LOC_LOCREG.LOCID, " & _
               "{2}{1}_LOC_LOCREG.LOCTYPE " & _
               "FROM {2}{1}_LOC_LOCREG " & _
               "WHERE {10}({2}{1}_LOC_LOCREG.LOCTYPE  LIKE '{11}')"

      ' Layers are left-joined to result descriptions and locations, so a layer without a location
      ' still appears, with null coordinates. Depths are turned into elevations below the
      ' location's ZCOORDB. With ZCOORDB 100, DEPTHFROM 2 and DEPTHTO 5, SQL_Z1 is 98 and SQL_Z2
      ' is 95. {11} is inserted unquoted, so GLQ_ID is compared to a bare numeric literal. The
      ' matching prefix fragment is GLQ_LAYER_WHERE_PrjID_AND.
      Case EnumDbSql.Qry_GlqGType
        ' 0 = PrjID
        ' 1 = Subsurface
        ' 2 = GLQId
        '  3 = INVID
        '  4 = Kurzname (SHORTNAME)
        '  5 = Orts Namen (LONGNAME)
        '  6 = XCOORD
        '  7 = YCOORD
        '  8 = ZCOORDB
        '  9 = ZCOORDE
        ' 10 = Tiefe (DEPTHFROM - DEPTHTO)               ... ogllayer_Depth
        sSql = "SELECT {2}{1}_GLQ_LAYER.*, " & _
               "{2}{1}_GLQ_RESDESC.RES_NAME, " & _
               "{2}{1}_GLQ_RESDESC.RES_EXPR, " & _
               "{2}{1}_LOC_LOCREG.INVID, " & _
               "{2}{1}_LOC_LOCREG.SHORTNAME, " & _
               "{2}{1}_LOC_LOCREG.LONGNAME, " & _
               "{2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
               "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
               "{2}{1}_LOC_LOCREG.ZCOORDB, " & _
               "{2}{1}_LOC_LOCREG.ZCOORDE, " & _
               "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_GLQ_LAYER.DEPTHFROM) AS SQL_Z1, " & _
               "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_GLQ_LAYER.DEPTHTO) AS SQL_Z2 " & _
               "FROM ({2}{1}_GLQ_LAYER LEFT JOIN {2}{1}_GLQ_RESDESC ON ({2}{1}_GLQ_LAYER.GLQ_ID = {2}{1}_GLQ_RESDESC.GLQ_ID) AND " & _
                 "({2}{1}_GLQ_LAYER.RES_ID = {2}{1}_GLQ_RESDESC.RES_ID)) LEFT JOIN {2}{1}_LOC_LOCREG ON ({2}{1}_GLQ_LAYER.LOCID = " & _
                 "{2}{1}_LOC_LOCREG.LOCID) AND ({2}{1}_GLQ_LAYER.PRJ_ID = {2}{1}_LOC_LOCREG.PRJ_ID) " & _
               "WHERE {10}({2}{1}_GLQ_LAYER.GLQ_ID={11})"

      ' Identical to Qry_LocGType_LOCREG except for the filter. (0=0) keeps the WHERE clause valid
      ' both with an empty {10} and with a prefix ending in "AND ". As a result, every location
      ' row passes unless the prefix restricts it.
      Case EnumDbSql.Qry_LocGType_LOCREG_New
        ' GeODin extensions 20.01.2020 - new SQL Statement
        '  0 = INVID
        '  1 = Orts Namen (LONGNAME)
        '  2 = XCOORD
        '  3 = YCOORD
        '  4 = ZCOORDB
        '  5 = Tiefe (ZCOORDB -ZCOORDE)       ... SQL.Depth
        '  6 = Datenbank Namen                ... Prefix Beschreibung
        '  7 = GeODin Tabellenmerkung         ... TabelleAppStr
        '  8 = Baustein Inventareigenschaft   ... Baustein Beschreibung
        ' == 9 = Inventar Nummer
        sSql = "SELECT {2}{1}_LOC_LOCREG.INVID, " & _
               "{2}{1}_LOC_LOCREG.LONGNAME, " & _
               "{2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
               "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
               "{2}{1}_LOC_LOCREG.ZCOORDB AS SQL_Z1, " & _
               "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_LOCREG.ZCOORDE) AS SQL_Z2, " & _
               "{2}{1}_LOC_LOCREG.SHORTNAME, " & _
               "{2}{1}_LOC_LOCREG.ZCOORDB, " & _
               "{2}{1}_LOC_LOCREG.ZCOORDE, " & _
               "{2}{1}_LOC_LOCREG.PRJ_ID, " & _
               "{2}{1}_LOC_LOCREG.LOCID, " & _
               "{2}{1}_LOC_LOCREG.LOCTYPE " & _
               "FROM {2}{1}_LOC_LOCREG " & _
               "WHERE {10}(0=0)"

      ' Counts matching inventory ids in three registers and returns one row per register, tagged
      ' in qDESC as "{11}@LOCREG", "@FILREG" or "@PRBREG". The pattern has ten single-character
      ' wildcards, then the tag, then three more. With {11} = "AB" it matches ids of exactly 15
      ' characters that hold "AB" at positions 11 and 12. Rows are sorted by count, largest first.
      Case EnumDbSql.Cnt_MesGType
        ' 0 = {Optionen}{PrjID}: Sql.Where => PrjID
        ' 1 = Prefix Beschreibung ... Datenbank Namen
        ' 2 = GeODin Tabellenmerkung ... TabelleAppStr
        ' 3 = Mess Prefix          ... Typ Messgröße
        ' 4 = Mess Name            ... Typ Name
        sSql = "SELECT Count(*) AS qCNT, '{11}@LOCREG' AS qDESC, '{12}' AS qNAME FROM {2}{1}_LOC_LOCREG WHERE {10}({2}{1}_LOC_LOCREG.INVID  LIKE '__________{11}___') UNION " & _
              "SELECT Count(*) AS qCNT, '{11}@FILREG' AS qDESC, '{12}' AS qNAME FROM {2}{1}_LOC_LOCREG INNER JOIN {2}{1}_LOC_FILREG ON ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_FILREG.PRJ_ID) AND ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_FILREG.LOCID) WHERE {10}({2}{1}_LOC_FILREG.INVID Like '__________{11}___') UNION " & _
              "SELECT Count(*) AS qCNT, '{11}@PRBREG' AS qDESC, '{12}' AS qNAME FROM {2}{1}_LOC_LOCREG INNER JOIN {2}{1}_LOC_PRBREG ON ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_PRBREG.PRJ_ID) AND ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_PRBREG.LOCID) WHERE {10}({2}{1}_LOC_PRBREG.INVID Like '__________{11}___') ORDER BY qCNT DESC"

      Case EnumDbSql.Cnt_MesGType_LOCREG

        ' Count partner of Qry_MesGType_LOCREG. It uses the same prefix and the same inventory-id
        ' pattern, so the count equals the number of rows that query returns.
        sSql = "SELECT COUNT(*) AS SQL_CNT FROM {2}{1}_LOC_LOCREG WHERE {10}({2}{1}_LOC_LOCREG.INVID  LIKE '__________{11}___')"

      ' Location rows whose own INVID carries the measurement type at positions 11 onward. The
      ' columns match the LOCREG location query except for the missing LOCTYPE column.
      Case EnumDbSql.Qry_MesGType_LOCREG
        ' Spalte => Bedeutung
        '  0 = INVID
        '  1 = Orts Namen (LONGNAME)
        '  2 = XCOORD
        '  3 = YCOORD
        '  4 = ZCOORDB
        '  5 = Tiefe (ZCOORDB -ZCOORDE)       ... SQL.Depth
        '  6 = Datenbank Namen                ... Prefix Beschreibung
        '  7 = GeODin Tabellenmerkung         ... TabelleAppStr
        '  8 = Baustein Inventareigenschaft   ... Baustein Beschreibung
        ' == 9 = Inventar Nummer
        sSql = "SELECT {2}{1}_LOC_LOCREG.INVID, " & _
               "{2}{1}_LOC_LOCREG.LONGNAME, " & _
               "{2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
               "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
               "{2}{1}_LOC_LOCREG.ZCOORDB AS SQL_Z1, " & _
               "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_LOCREG.ZCOORDE) AS SQL_Z2, " & _
               "{2}{1}_LOC_LOCREG.SHORTNAME, " & _
               "{2}{1}_LOC_LOCREG.ZCOORDB, " & _
               "{2}{1}_LOC_LOCREG.ZCOORDE, " & _
               "{2}{1}_LOC_LOCREG.PRJ_ID, " & _
               "{2}{1}_LOC_LOCREG.LOCID " & _
               "FROM {2}{1}_LOC_LOCREG " & _
               "WHERE {10}({2}{1}_LOC_LOCREG.INVID  LIKE '__________{11}___')"

      Case EnumDbSql.Cnt_MesGType_FILREG

        ' Count partner of Qry_MesGType_FILREG. The inner join counts only register rows that have
        ' a matching location in the same project.
        sSql = "SELECT COUNT(*) AS SQL_CNT FROM {2}{1}_LOC_LOCREG INNER JOIN {2}{1}_LOC_FILREG ON " & _
               "({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_FILREG.LOCID) AND " & _
               "({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_FILREG.PRJ_ID) WHERE {10}({2}{1}_LOC_FILREG.INVID  LIKE '__________{11}___')"

      ' Coordinates come from the parent location. Elevations are ZCOORDB minus the register's
      ' INVZBEG/INVZEND: ZCOORDB 50 with INVZBEG 3 gives SQL_Z1 47. Rows without a location are
      ' dropped by the inner join.
      Case EnumDbSql.Qry_MesGType_FILREG
        ' Spalte => Bedeutung
        '  0 = INVID
        '  1 = Orts Namen (LONGNAME)
        '  2 = XCOORD
        '  3 = YCOORD
        '  4 = ZCOORDB
        '  5 = Tiefe (ZCOORDB -ZCOORDE)       ... SQL.Depth
        '  6 = Datenbank Namen                ... Prefix Beschreibung
        '  7 = GeODin Tabellenmerkung         ... TabelleAppStr
        '  8 = Baustein Inventareigenschaft   ... Baustein Beschreibung
        ' == 9 = Inventar Nummer
        sSql = "SELECT {2}{1}_LOC_FILREG.INVID, " & _
               "{2}{1}_LOC_LOCREG.SHORTNAME, " & _
               "{2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
               "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
               "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_FILREG.INVZBEG) AS SQL_Z1, " & _
               "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_FILREG.INVZEND) AS SQL_Z2, " & _
               "{2}{1}_LOC_FILREG.INVNAME, " & _
               "{2}{1}_LOC_FILREG.INVZBEG, " & _
               "{2}{1}_LOC_FILREG.INVZEND, " & _
               "{2}{1}_LOC_FILREG.PRJ_ID, " & _
               "{2}{1}_LOC_FILREG.LOCID " & _
               "FROM {2}{1}_LOC_LOCREG INNER JOIN {2}{1}_LOC_FILREG ON " & _
               "({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_FILREG.LOCID) AND " & _
               "({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_FILREG.PRJ_ID) WHERE {10}({2}{1}_LOC_FILREG.INVID  LIKE '__________{11}___')"

      Case EnumDbSql.Cnt_MesGType_PRBREG

        ' Count partner of Qry_MesGType_PRBREG, built the same way as the FILREG count.
        sSql = "SELECT COUNT(*) AS SQL_CNT FROM {2}{1}_LOC_LOCREG INNER JOIN {2}{1}_LOC_PRBREG ON " & _
               "({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_PRBREG.LOCID) AND " & _
               "({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_PRBREG.PRJ_ID) WHERE {10}({2}{1}_LOC_PRBREG.INVID  LIKE '__________{11}___')"

      ' Same shape as the FILREG query, but reads the PRBREG register. Elevations are again
      ' ZCOORDB minus INVZBEG/INVZEND.
      Case EnumDbSql.Qry_MesGType_PRBREG
        ' Spalte => Bedeutung
        '  0 = INVID
        '  1 = Orts Namen (LONGNAME)
        '  2 = XCOORD
        '  3 = YCOORD
        '  4 = ZCOORDB
        '  5 = Tiefe (ZCOORDB -ZCOORDE)       ... SQL.Depth
        '  6 = Datenbank Namen                ... Prefix Beschreibung
        '  7 = GeODin Tabellenmerkung         ... TabelleAppStr
        '  8 = Baustein Inventareigenschaft   ... Baustein Beschreibung
        ' == 9 = Inventar Nummer
        sSql = "SELECT {2}{1}_LOC_PRBREG.INVID, " & _
               "{2}{1}_LOC_LOCREG.SHORTNAME, " & _
               "{2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
               "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
               "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_PRBREG.INVZBEG) AS SQL_Z1, " & _
               "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_PRBREG.INVZEND) AS SQL_Z2, " & _
               "{2}{1}_LOC_PRBREG.INVNAME, " & _
               "{2}{1}_LOC_PRBREG.INVZBEG, " & _
               "{2}{1}_LOC_PRBREG.INVZEND, " & _
               "{2}{1}_LOC_PRBREG.PRJ_ID, " & _
               "{2}{1}_LOC_PRBREG.LOCID " & _
               "FROM {2}{1}_LOC_LOCREG INNER JOIN {2}{1}_LOC_PRBREG ON " & _
               "({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_PRBREG.LOCID) AND " & _
               "({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_PRBREG.PRJ_ID) WHERE {10}({2}{1}_LOC_PRBREG.INVID  LIKE '__________{11}___')"

      ' Here {10} is not a WHERE prefix but the location type compared to GEN_DESC. Callers
      ' therefore pass the type value itself. The query returns only table descriptions whose type
      ' entry has TAB_TYPE 1.
      Case EnumDbSql.SYS_LOC_BASTAB
        ' {TAB_TYPE == 1} Query BASTABS from table name
        ' 1 = Datenbank Namen    (PrefixGeODinDatabase.GeODinDatabaseName)
        ' 2 = Bereich Namen      (EnumDlgSql.SYS_LOC_INVENTAR.getText(1, Tag.Name))
        sSql = "SELECT {2}{1}_SYS_LOCTABS.TAB_DESC " & _
               "FROM {2}{1}_SYS_LOCTABS INNER JOIN {2}{1}_SYS_LOCTABTY ON {2}{1}_SYS_LOCTABS.TAB_DESC = {2}{1}_SYS_LOCTABTY.TAB_DESC " & _
               "WHERE ({2}{1}_SYS_LOCTABS.GEN_DESC = '{10}') AND ({2}{1}_SYS_LOCTABTY.TAB_TYPE = 1)"

      ' Narrows SYS_LOC_BASTAB further to table types that also have TAB_OPT = 1.
      Case EnumDbSql.SYS_LOC_BASTAB_OPT
        ' {TAB_TYPE == 1} Query BASTABS from table name
        ' 1 = Datenbank Namen    (PrefixGeODinDatabase.GeODinDatabaseName)
        ' 2 = Bereich Namen      (EnumDlgSql.SYS_LOC_INVENTAR.getText(1, Tag.Name))
        sSql = "SELECT {2}{1}_SYS_LOCTABS.TAB_DESC " & _
               "FROM {2}{1}_SYS_LOCTABS INNER JOIN {2}{1}_SYS_LOCTABTY ON {2}{1}_SYS_LOCTABS.TAB_DESC = {2}{1}_SYS_LOCTABTY.TAB_DESC " & _
               "WHERE ({2}{1}_SYS_LOCTABS.GEN_DESC = '{10}') AND ({2}{1}_SYS_LOCTABTY.TAB_TYPE = 1) AND ({2}{1}_SYS_LOCTABTY.TAB_OPT = 1)"

      Case EnumDbSql.SYS_LOCTYPES_Cnt

        ' One row per location type with its number of locations. Because of the inner join, types
        ' with no locations, and locations whose LOCTYPE has no type entry, do not appear.
        sSql = "SELECT COUNT(*) AS qCNT, {2}{1}_SYS_LOCTYPES.GEN_DESC AS qDESC, {2}{1}_SYS_LOCTYPES.GEN_NAME AS qNAME " & _
                "FROM {2}{1}_LOC_LOCREG INNER JOIN {2}{1}_SYS_LOCTYPES ON {2}{1}_LOC_LOCREG.LOCTYPE = {2}{1}_SYS_LOCTYPES.GEN_DESC " & _
                "WHERE {10}(0=0) " & _
                "GROUP BY {2}{1}_SYS_LOCTYPES.GEN_DESC, {2}{1}_SYS_LOCTYPES.GEN_NAME"

      Case EnumDbSql.SYS_PRJDEFS_QryOrGrp
        ' 1 = Datenbank Namen    (PrefixGeODinDatabase.GeODinDatabaseName)
        ' 2 = Leer String "(Optionen){PrjID}:" ... {Optionen}
        ' 3 = Project ID          (EnumDlgSql.LOC_LOCREG.getText(2, Tag.Tbl.PrjID))
        ' 4 = OBJ_DESC            (OBJ_DESC LIKE)
        ' OBJ_DESC LIKE "QRY*" OR  OBJ_DESC LIKE "GRP*"
        ' OBJ_DESC = 'QRY' OR OBJ_DESC = 'GRP'
        sSql = "SELECT {2}{1}_SYS_PRJDEFS.PRJ_ID, {2}{1}_SYS_PRJDEFS.OBJ_DESC AS qDESC, {2}{1}_SYS_PRJDEFS.OBJ_NAME AS qNAME, Q.OBJ_COUNT " &
               "FROM {2}{1}_SYS_PRJDEFS " &
               "INNER JOIN (SELECT {2}{1}_SYS_PRJDEFS.PRJ_ID, Min({2}{1}_SYS_PRJDEFS.OBJ_ID) AS MIN_ID, " &
               "Count({2}{1}_SYS_PRJDEFS.OBJ_ID) AS OBJ_COUNT FROM {2}{1}_SYS_PRJDEFS " &
               "GROUP BY {2}{1}_SYS_PRJDEFS.PRJ_ID, {2}{1}_SYS_PRJDEFS.OBJ_DESC, {2}{1}_SYS_PRJDEFS.OBJ_NAME HAVING " &
               "({2}{1}_SYS_PRJDEFS.PRJ_ID = '{10}') ) Q ON ({2}{1}_SYS_PRJDEFS.PRJ_ID = Q.PRJ_ID) AND " &
               "({2}{1}_SYS_PRJDEFS.OBJ_ID = Q.MIN_ID)" &
               "WHERE ({2}{1}_SYS_PRJDEFS.OBJ_DESC LIKE '{11}') "

        ' For project {10}, considers definitions whose OBJ_DESC equals {11} or {12}. It groups
        ' them by name and keeps the highest OBJ_ID of each name, then joins back to read that
        ' row's description and name. For example, three rows named "X" with ids 4, 7 and 9 give
        ' one row taken from id 9, with OBJ_COUNT 3.
        sSql = "SELECT PD.PRJ_ID, PD.OBJ_DESC AS qDESC, PD.OBJ_NAME AS qNAME, Q.OBJ_COUNT " &
               "FROM {2}{1}_SYS_PRJDEFS PD " &
               "INNER JOIN (SELECT P2.PRJ_ID, Max(P2.OBJ_ID) AS OBJ_ID, " &
               "Count(P2.OBJ_ID) AS OBJ_COUNT FROM {2}{1}_SYS_PRJDEFS P2 " &
               "WHERE (P2.PRJ_ID = '{10}') AND ((P2.OBJ_DESC = '{11}') OR (P2.OBJ_DESC = '{12}')) " &
               "GROUP BY P2.PRJ_ID, P2.OBJ_NAME ) Q ON (PD.PRJ_ID = Q.PRJ_ID) AND " &
               "(PD.OBJ_ID = Q.OBJ_ID)"

      ' Unlike that query, this one also returns the chosen OBJ_ID, and keeps the original column
      ' names instead of the qDESC/qNAME aliases.
      Case EnumDbSql.SYS_PRJDEFS_Nodes
        ' same as SYS_PRJDEFS_QryOrGrp
        sSql = "SELECT PD.PRJ_ID, Q.OBJ_ID, PD.OBJ_DESC, PD.OBJ_NAME, Q.OBJ_COUNT " &
               "FROM {2}{1}_SYS_PRJDEFS PD " &
               "INNER JOIN (SELECT P2.PRJ_ID, Max(P2.OBJ_ID) AS OBJ_ID, " &
               "Count(P2.OBJ_ID) AS OBJ_COUNT FROM {2}{1}_SYS_PRJDEFS P2 " &
               "WHERE (P2.PRJ_ID = '{10}') AND ((P2.OBJ_DESC = '{11}') OR (P2.OBJ_DESC = '{12}')) " &
               "GROUP BY P2.PRJ_ID, P2.OBJ_NAME ) Q ON (PD.PRJ_ID = Q.PRJ_ID) AND " &
               "(PD.OBJ_ID = Q.OBJ_ID)"

      ' Lists every definition row of project {10} whose OBJ_DESC is exactly GLQEXEC. No further
      ' tags are read.
      Case EnumDbSql.SYS_PRJDEFS_GLQEXEC
        ' execute.glqexec
        ' {Optionen}:SYS_Qry
        ' 0 = qDESC
        ' 1 = qName
        ' OBJ_DESC LIKE "QRY*"
        sSql = "SELECT PRJ_ID, OBJ_ID, OBJ_DESC, OBJ_NAME, OBJ_OWNER FROM {2}{1}_SYS_PRJDEFS PD " &
                "WHERE (PD.PRJ_ID = '{10}') AND (PD.OBJ_DESC = 'GLQEXEC') "

      ' Description {11} is matched with LIKE and may contain wildcards. Name {12} must match
      ' exactly.
      Case EnumDbSql.SYS_PRJDEFS_ROW

        ' OBJ_DESC LIKE "QRY*"
        sSql = "SELECT * FROM {2}{1}_SYS_PRJDEFS WHERE ({2}{1}_SYS_PRJDEFS.PRJ_ID = '{10}') AND " & _
              "({2}{1}_SYS_PRJDEFS.OBJ_DESC LIKE '{11}') AND ({2}{1}_SYS_PRJDEFS.OBJ_NAME = '{12}') "

      Case EnumDbSql.SYS_PRJDEFS_CNT

        sSql = "SELECT Count([OBJ_ID]) AS SQL_CNT FROM {2}{1}_SYS_PRJDEFS " &
               "WHERE ((({2}{1}_SYS_PRJDEFS.PRJ_ID)='{10}') AND " &
               "(({2}{1}_SYS_PRJDEFS.OBJ_DESC)='{11}') AND " &
               "(({2}{1}_SYS_PRJDEFS.OBJ_NAME)='{12}'))"
        ' The statement actually returned needs four caller tags: project {10}, two alternative
        ' descriptions {11}/{12}, and name {13}. The combined list must therefore reach index 13.
        sSql = "SELECT Count(PD.OBJ_ID) AS SQL_CNT FROM {2}{1}_SYS_PRJDEFS PD " &
                "WHERE ((PD.PRJ_ID='{10}') AND ((PD.OBJ_DESC='{11}') OR " &
                  "(PD.OBJ_DESC='{12}')) AND (PD.OBJ_NAME='{13}'))"

      ' {10} is inserted unquoted, so the caller supplies a numeric literal.
      Case EnumDbSql.GLQ_EXECUTE_ROW
        ' OBJ_DESC LIKE "QRY*"
        sSql = "SELECT * FROM {2}{1}_GLQ_EXECUTE WHERE ({2}{1}_GLQ_EXECUTE.GLQ_ID = {10})"

      Case EnumDbSql.GLQ_EXECUTE_CNT

        ' {10} is inserted without quotes, so the caller passes a complete SQL literal, including
        ' its own quotes if OP_COMMENT is text.
        sSql = "SELECT Count([GLQ_ID]) AS SQL_CNT FROM {2}{1}_GLQ_EXECUTE WHERE ({2}{1}_GLQ_EXECUTE.OP_COMMENT = {10})"

      ' {10} must be a comma-separated list of ids. An empty list leaves IN () in the statement.
      Case EnumDbSql.SYS_GLQEXEC
        ' OBJ_DESC LIKE "QRY*"
        sSql = "SELECT * FROM {2}{1}_GLQ_EXECUTE WHERE ({2}{1}_GLQ_EXECUTE.GLQ_ID in ({10})) "

      ' The aliases give the same qDESC/qNAME/qOPT shape as the SYS_GenTypes queries, so one
      ' reader can handle all of them. Rows are sorted by name.
      Case EnumDbSql.SYS_INVTYPES
        ' Optionen:SHORTNAME Varchar(8)
        ' Optionen:LONGNAME Varchar(20)
        sSql = "SELECT INV_TYPE AS qDESC, INV_NAME AS qNAME, INV_OPT AS qOPT FROM {2}{1}_SYS_INVTYPES ORDER BY INV_NAME"

      ' The table name is {2} followed directly by {10}, not {2}{1}_, so the caller supplies the
      ' rest of the table name. The project filter {11} is a LIKE pattern.
      Case EnumDbSql.SYS_PROJECTS
        ' SHORTNAME Varchar(8)
        ' LONGNAME Varchar(20)
        sSql = "SELECT * FROM {2}{10} WHERE PRJ_ID LIKE '{11}'"

      Case EnumDbSql.SYS_GenTypes_LocType

        ' Unfiltered type list with the common qDESC/qNAME/qOPT columns.
        sSql = "select GEN_DESC as qDESC, GEN_NAME as qNAME, GEN_OPT as qOPT from {2}{1}_SYS_LOCTYPES"

      Case EnumDbSql.SYS_GenTypes_InvType

        ' Same column shape as SYS_GenTypes_LocType, read from the inventory types table.
        sSql = "select INV_TYPE as qDESC, INV_NAME as qNAME, INV_OPT as qOPT from {2}{1}_SYS_INVTYPES"

      Case EnumDbSql.SYS_GenTypes_Else

        ' 0=9 is never true. The statement returns the qDESC/qNAME/qOPT columns with no rows.
        sSql = "select GEN_DESC as qDESC, GEN_NAME as qNAME, GEN_OPT as qOPT from {2}{1}_SYS_LOCTYPES where 0=9"

      ' The statement can only run if table {10} has a column {11}. When it runs, it returns that
      ' column for every row.
      Case EnumDbSql.APP_FieldExists
        ' 1 = Datenbank Namen    (PrefixGeODinDatabase.GeODinDatabaseName)
        ' 2 = GEODINTEST
        ' 3 = FieldName     (FieldName)
        sSql = "SELECT {2}{1}_{10}.{11} FROM {2}{1}_{10}"

      ' 0=9 returns no rows. Running it only checks that table {10} can be queried.
      Case EnumDbSql.APP_TableExists
        ' 1 = Datenbank Namen    (PrefixGeODinDatabase.GeODinDatabaseName)
        ' 2 = GEODINTEST
        ' 3 = FieldName     (FieldName)
        sSql = "SELECT * FROM {2}{1}_{10} WHERE 0=9"

      Case EnumDbSql.LOC_LOCREG_INVID

        ' Finds locations whose own INVID, or the INVID of any of their file or sample register
        ' rows, is in the list {10}. Each left join repeats a location once per matching register
        ' row. The GROUP BY collapses those repeats to one row per location.
        sSql = "SELECT {2}{1}_LOC_LOCREG.PRJ_ID, {2}{1}_LOC_LOCREG.LOCID, {2}{1}_LOC_LOCREG.INVID " & _
               "FROM ({2}{1}_LOC_LOCREG LEFT JOIN {2}{1}_LOC_FILREG ON ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_FILREG.LOCID) AND ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_FILREG.PRJ_ID)) LEFT JOIN {2}{1}_LOC_PRBREG ON ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_PRBREG.LOCID) AND ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_PRBREG.PRJ_ID) " & _
               "WHERE ({2}{1}_LOC_LOCREG.INVID In ({10})) OR ({2}{1}_LOC_FILREG.INVID In ({10})) OR ({2}{1}_LOC_PRBREG.INVID In ({10})) " & _
               "GROUP BY {2}{1}_LOC_LOCREG.PRJ_ID, {2}{1}_LOC_LOCREG.LOCID, {2}{1}_LOC_LOCREG.INVID"

      Case EnumDbSql.LOC_LOCREG_COUNT

        ' Unlike LOC_LOCREG_INVID, this count looks only at the locations' own INVID.
        sSql = "SELECT count(*) AS SQL_LOCID_CNT FROM {2}{1}_LOC_LOCREG WHERE ({2}{1}_LOC_LOCREG.INVID In ({10}))"

      Case EnumDbSql.LOC_LOCREG_WHERE_PrjID_AND

        ' Returns a fragment rather than a full statement. It ends in "AND " and is meant to be
        ' passed back in as the {10} tag of another key. It passes as a format argument, not a
        ' format string, so its text is not formatted twice.
        sSql = "({2}{1}_LOC_LOCREG.PRJ_ID = '{10}') AND "

      Case EnumDbSql.GLQ_LAYER_WHERE_PrjID_AND

        ' Same kind of fragment, qualified by GLQ_LAYER, for use with Qry_GlqGType.
        sSql = "({2}{1}_GLQ_LAYER.PRJ_ID = '{10}') AND "

      Case Else
        ' An unknown key is logged as critical and raised as ApplicationException. No partial SQL
        ' is returned.
        sRet = String.Format("GeODinDatabase.getDbSql() - SQL-Statement »{0}« is not defined!", aSqlKey)
        gGeODin.Log.Critical(sRet)
        Throw New ApplicationException(sRet)
    End Select

    Select Case DbTyp
      Case EnumDbTyp.MsAccess
      Case EnumDbTyp.MsSdf
      Case EnumDbTyp.MSDAORA
      Case EnumDbTyp.ODBC
      Case EnumDbTyp.OraOLEDB
      Case EnumDbTyp.Oracle
      Case EnumDbTyp.SQLOLEDB
    End Select

    ' Replace {0},{1} ... in Sql statement (sSql)
    sRet = String.Format(sSql, sSqlTag.ToArray)

    Return sRet

  End Function

  ''' <summary>
  ''' The database node uses this fixed project id. GetNode builds its child keys from it, and
  ''' qDatasetFind matches queries against it.
  ''' </summary>
  Public ReadOnly Property PrjID() As String Implements IGeODinTreeNode.PrjID
    Get
      Return "DBDEF"
    End Get
  End Property

  ''' <summary>
  ''' One property serves both the displayed label and the sort key, so nodes sort by database name.
  ''' </summary>
  Public ReadOnly Property Label() As String Implements IGeODinTreeNode.Label, IGeODinTreeNode.LabelOrder
    Get
      Return Me.Name
    End Get
  End Property

  Public ReadOnly Property Database() As GeODinDatabase Implements IGeODinTreeNode.Database
    Get
      Return Me
    End Get
  End Property

  ''' <summary>
  ''' The same three classes, in the same order, that GetNode creates as child nodes.
  ''' </summary>
  Public ReadOnly Property QrySubTrees() As IList(Of GeODinQuery.EnumDesc) Implements IGeODinTreeNode.QrySubTrees
    Get
      ' GeODinDatabase NodeFor SubTree of Locations, Messungen, Extension Definitionen
      Return Array.AsReadOnly(New GeODinQuery.EnumDesc() {GeODinQuery.EnumDesc.LocClass, GeODinQuery.EnumDesc.MesClass, GeODinQuery.EnumDesc.XtnClass})
    End Get
  End Property

  Public Sub ShowFrmProperty() Implements IGeODinTreeNode.ShowFrmProperty
    Dim Settings As CPropertyUI.ICPropertySet

    ' For a hidden database, Nothing is handed to the property form, so no settings are shown.
    ' Otherwise the form gets a Settings wrapper around this instance.
    If Me.ConfigXtnHideDatabase Then
      Settings = Nothing
      gGeODin.FrmProp.ShowPropSet(Settings)
    Else
      Settings = New GeODinDatabase.Settings(Me)
      gGeODin.FrmProp.ShowPropSet(Settings)
    End If

  End Sub

  Public Sub OnAppSelectLocation() Implements IGeODinTreeNode.OnAppSelectLocation

    ' A return value of 0 means the selection succeeded, and the application is then brought to
    ' the front. Any other value shows the application's last error text.
    If gGeODin.App.SelectObject(Me, 0, "", "") = 0 Then
      gGeODin.App.ComObjectToTop()
    Else
      MsgBox(gGeODin.App.ExceptionMsg, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "GeODin Error")
    End If
  End Sub

  Public Function GetNode() As TreeNode Implements IGeODinTreeNode.GetNode
    Dim sTNodeKey As String
    Dim sTNodeText As String
    Dim iTNodeImageIndex As Integer
    Dim dbType As GeODinQuery.EnumDesc
    Dim iImageIndex As Integer

    ' Initial image for the root node. The state checks below overwrite it on every call.
    iTNodeImageIndex = 8

    ' Without the dock window there is no context menu to attach, so no node is built.
    If gGeODin.DockWin Is Nothing Then
      ' DockWindow not visible initialized
      Return Nothing
    End If

    ' Verify if Node allready exists
    If _TNode Is Nothing Then
      ' Création de l’arborescence dans Database Window
      sTNodeText = Me.Label

      ' The root node is created once and cached in _TNode. Later calls only refresh its image,
      ' colour and tooltip. Name holds the GUID, and Tag holds this instance, so handlers can find
      ' the database from the node.
      _TNode = New TreeNode(sTNodeText, iTNodeImageIndex, iTNodeImageIndex)

      _TNode.Name = GUID
      _TNode.Tag = Me
      _TNode.ContextMenuStrip = gGeODin.DockWin.ConMenDatabase

      ' ForeColor for GeODinTreeViewDatabase
      If ForeColor_Disabled.IsEmpty Then
        ' Static ForeColor Default
        ForeColor = _TNode.ForeColor
        ' Static ForeColor Disabled
        ForeColor_Disabled = Color.Gray
      End If


      For Each dbType In {GeODinQuery.EnumDesc.LocClass, _
                          GeODinQuery.EnumDesc.MesClass, _
                          GeODinQuery.EnumDesc.XtnClass}

        ' The child text is a resource looked up by the class's member name. The child key
        ' combines PrjID with the class, so keys stay unique among the three children.
        sTNodeText = gGeODin.GetResTerm("dbsTNode" & dbType.ToString)
        sTNodeKey = Me.PrjID & "::" & dbType

        Select Case dbType
          Case GeODinQuery.EnumDesc.LocClass
            iTNodeImageIndex = 21
          Case GeODinQuery.EnumDesc.MesClass
            iTNodeImageIndex = 25
          Case GeODinQuery.EnumDesc.XtnClass
            iTNodeImageIndex = 29
        End Select
        _TNode.Nodes.Add(sTNodeKey, sTNodeText, iTNodeImageIndex, iTNodeImageIndex)
        ' A child's Tag holds only the class enum, not a database. Handlers can tell child nodes
        ' from the root by the Tag's type.
        _TNode.Nodes(sTNodeKey).Tag = dbType
        _TNode.Nodes(sTNodeKey).ContextMenuStrip = gGeODin.DockWin.ConMenQuery
      Next

    End If
    ' Tree Image indexes
    If IsDACCnn Then
      ' Datenbank verbindung existiert DAO, OleDb
      iImageIndex = 12 ' Berechtigungsschlüssel
    Else
      ' kein ConnectionString
      iImageIndex = 8 ' Server mit hinzufügerzeichen
    End If

    ' Database Link is offline or res Server disabled
    If ConfigXtnHideDatabase OrElse _
       (Me.State And EnumState.DbsFailure) = EnumState.DbsFailure Then
      ' Critical Error connection failure
      _TNode.ImageIndex = iImageIndex + 2
      ' Image offsets are added to a base of 12 when a connection object exists, or 8 when it does
      ' not. The offsets are: +2 hidden or failed, +3 open, +0 enabled, +1 disabled. Hidden and
      ' failure are tested first, so a failed database shows as failed even if DbsOpen is also
      ' set. For example, an open database with a connection gets image 15.
      _TNode.ForeColor = ForeColor
    ElseIf (Me.State And EnumState.DbsOpen) = EnumState.DbsOpen Then
      ' Green open Db connection
      _TNode.ImageIndex = iImageIndex + 3
      _TNode.ForeColor = ForeColor
    ElseIf Enable Then
      ' hinzufügerzeichen
      _TNode.ImageIndex = iImageIndex
      _TNode.ForeColor = ForeColor
    Else
      ' kein connection Db disabled
      _TNode.ImageIndex = iImageIndex + 1
      ' Only the disabled case uses the grey colour. ForeColor_Disabled is still empty before the
      ' first node exists, so the first node ever built captures the default colour.
      _TNode.ForeColor = ForeColor_Disabled
    End If

    _TNode.ToolTipText = Me.UI_ToolTipText()
    ' Mirroring the image keeps the icon unchanged when the node is selected.
    _TNode.SelectedImageIndex = _TNode.ImageIndex
    Return _TNode

  End Function
  Public Function OnBeforeExpand(ByRef Node As TreeNode) As Integer Implements IGeODinTreeNode.OnBeforeExpand

    ' A disabled database shows a message and returns 1 without trying to open.
    If Not Me.Enable Then
      ' DatabaseName is disabled
      gGeODin.DockWin.showMsgBox(Me.Name & " hat keine Datenbankverbindung", "GeODinXtn - Test")
      Return 1
    End If

    ' Set Mouse Cursor Normal
    TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

    ' Open Database database
    If (Me.State And EnumState.DbsOpen) = 0 Then
      ' The open flag is set before Validate runs. A GoQueryUpdateException from Validate is
      ' swallowed, so expansion goes on, and the node is redrawn afterwards.
      Me.setState(EnumState.DbsOpen)


      Try
        Me.Validate()
      Catch ex As GoQueryUpdateException

      End Try

      gGeODin.DockWin.TVwDatabases_UpdateNode(Me)

    End If

    ' The state is read again here, so the result reflects whatever setState and Validate left.
    ' Any nonzero bit test counts as True: the method returns 0 when open and 1 otherwise.
    If (Me.State And EnumState.DbsOpen) Then
      Return 0
    Else
      Return 1
    End If

  End Function
  Public Sub OnClick(ByRef Node As TreeNode) Implements IGeODinTreeNode.OnClick
    ' Stub
  End Sub
  Public Sub OnDoubleClick(ByRef Node As TreeNode) Implements IGeODinTreeNode.OnDoubleClick
    ' Stub
  End Sub

#Region "Setup Database connection CPropertyUI.ICPropertySet"

  Partial Public Class Settings
    Implements CPropertyUI.ICPropertySet

    ''' <summary>
    ''' The database whose properties are shown. Name reads through it, so the grid always shows the
    ''' current name.
    ''' </summary>
    Private _ObjTag As GeODinDatabase
    Private _IsChanged As Boolean
    Private _SpatialReference As ISpatialReference
    Private _HasSpatialReference As Boolean
    Private _QryExtent As oxModul.geodinQueryExtentType4DB

    ''' <summary>
    ''' These attributes set the category, description and caption the property grid shows for this
    ''' read-only entry.
    ''' </summary>
    <CategoryAttribute("GeODin Database"), _
     DescriptionAttribute("Database Connection Name"), _
     DisplayNameAttribute("Name")> _
    Public ReadOnly Property [Name]() As String
      Get
        Return _ObjTag.Name
      End Get
    End Property

  End Class

#End Region

#Region "System.Collections.Generic"

  ''' <summary>
  ''' Predicate for list searches that matches a database by name. Option Compare Text makes this =
  ''' comparison case-insensitive.
  ''' </summary>
  Private Function qdbFind(ByVal qdb As GeODinDatabase) As Boolean
    Return qdb.Name = _Name
  End Function

  ''' <summary>
  ''' Matches queries whose PrjID equals this node's fixed "DBDEF". Like qdbFind, the comparison is
  ''' case-insensitive under Option Compare Text.
  ''' </summary>
  Private Function qDatasetFind(ByVal qry As GeODinQuery) As Boolean
    Return qry.PrjID = Me.PrjID
  End Function

#End Region

End Class

-- The tables that ObteVan writes: one T_DWG row per save, one T_AEND row per revision block and one
-- T_SCHK row per title block. Each <prefix>_ATT_<tag> column takes the attribute with that tag.
CREATE TABLE T_DWG (
    DWG_Name VARCHAR(255),
    DWG_FullFileName VARCHAR(1024),
    DWG_FUNC VARCHAR(50),
    DWG_USER VARCHAR(255),
    DWG_COMP VARCHAR(255),
    DWG_DATETIME CHAR(14)
);

CREATE TABLE T_AEND (
    AEND_Name VARCHAR(255),
    AEND_FullFileName VARCHAR(1024),
    AEND_Layout VARCHAR(255),
    AEND_LayoutNum INTEGER,
    AEND_BlName VARCHAR(255),
    AEND_FUNC VARCHAR(50),
    AEND_USER VARCHAR(255),
    AEND_COMP VARCHAR(255),
    AEND_DATETIME CHAR(14),
    AEND_ATT_REV VARCHAR(255)
);

CREATE TABLE T_SCHK (
    SCHK_Name VARCHAR(255),
    SCHK_FullFileName VARCHAR(1024),
    SCHK_Layout VARCHAR(255),
    SCHK_LayoutNum INTEGER,
    SCHK_BlName VARCHAR(255),
    SCHK_FUNC VARCHAR(50),
    SCHK_USER VARCHAR(255),
    SCHK_COMP VARCHAR(255),
    SCHK_DATETIME CHAR(14),
    SCHK_ATT_TITEL VARCHAR(255)
);

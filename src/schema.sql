-- Database schema of RobinPDFImporter for MariaDB 10.11 (utf8mb4).
-- Load into an existing, empty database:  mariadb robin_pdfimporter < src/schema.sql
-- It drops and re-creates its tables and functions, so it can be loaded again.
-- Columns follow the SQL in src/DataOperators/*.vb. Work-table columns take text wherever the
-- program holds text, even where a parameter is declared as DbDataType.Int.

SET NAMES utf8mb4 COLLATE utf8mb4_general_ci;

-- ---------------------------------------------------------------------------------------------
-- Master tables (read only by the program; rows are inserted by hand or by tests)
-- ---------------------------------------------------------------------------------------------

-- Cells that tell which agency a workbook comes from (PdfImportDataOperator, PdfImportBatch).
-- sheet_number, row_number, column_number are 1-based.
DROP TABLE IF EXISTS ma_decision_contracting_agency;
CREATE TABLE ma_decision_contracting_agency (
    id                      INT          NOT NULL AUTO_INCREMENT,
    sheet_number            INT          NOT NULL,
    `row_number`            INT          NOT NULL,
    column_number           INT          NOT NULL,
    decision_text           VARCHAR(255) NOT NULL,
    contracting_agency_code INT          NOT NULL,
    apply_date_start        DATE         NOT NULL,
    apply_date_end          DATE         NOT NULL,
    PRIMARY KEY (id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Kinds of construction (工種).
DROP TABLE IF EXISTS ma_division;
CREATE TABLE ma_division (
    identity_id      INT          NULL,
    work_division    INT          NULL,
    type_number      INT          NULL,
    division_number  VARCHAR(20)  NULL,
    division_name    VARCHAR(255) NULL,
    apply_date_start DATE         NULL,
    apply_date_end   DATE         NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Areas (地区) of a prefecture.
DROP TABLE IF EXISTS ma_area;
CREATE TABLE ma_area (
    prefectures_code CHAR(2)      NULL,
    area_code        VARCHAR(10)  NULL,
    area_name        VARCHAR(255) NULL,
    apply_date_start DATE         NULL,
    apply_date_end   DATE         NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Code master; the units are the rows user_code '000000000', user_code_eda '00',
-- code_id 'ZZA01004', with their spellings in name1 ... name5.
DROP TABLE IF EXISTS ma_code_data;
CREATE TABLE ma_code_data (
    user_code     VARCHAR(9)   NULL,
    user_code_eda VARCHAR(2)   NULL,
    code_id       VARCHAR(8)   NULL,
    code_key      VARCHAR(20)  NULL,
    name1         VARCHAR(255) NULL,
    name2         VARCHAR(255) NULL,
    name3         VARCHAR(255) NULL,
    name4         VARCHAR(255) NULL,
    name5         VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Unit-cost effective dates (単価適用日), read by Robin.Common's
-- UnitCostEffectiveDateMasterDataOperator in ascending anno_domini_date order.
DROP TABLE IF EXISTS ma_unit_cost_effective_date;
CREATE TABLE ma_unit_cost_effective_date (
    id                        INT         NOT NULL AUTO_INCREMENT,
    anno_domini_date          DATE        NOT NULL,
    ad_publications_date      DATE        NOT NULL,
    years                     INT         NOT NULL,
    japanese_publication_date VARCHAR(20) NULL,
    PRIMARY KEY (id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- ---------------------------------------------------------------------------------------------
-- Work tables (emptied and filled by each import; every column may be NULL)
-- ---------------------------------------------------------------------------------------------

-- Construction header (工事見出し).
DROP TABLE IF EXISTS wk_kj_kouji_h;
CREATE TABLE wk_kj_kouji_h (
    contract_id        INT            NULL,
    work_kbn           INT            NULL,
    type_nbr           INT            NULL,
    kouji_nbr          VARCHAR(20)    NULL,
    kouji_name         VARCHAR(255)   NULL,
    kouji_basyo        VARCHAR(255)   NULL,
    hatyu              VARCHAR(10)    NULL,
    kurai              VARCHAR(10)    NULL,
    kousyu             VARCHAR(20)    NULL,
    keihi_ritsu        DOUBLE         NULL,
    tiku_hosei         VARCHAR(10)    NULL,
    image_up           VARCHAR(10)    NULL,
    jiki_hosei         DOUBLE         NULL,
    takasa             DOUBLE         NULL,
    kaijyo_hosei       VARCHAR(10)    NULL,
    maebarai           DOUBLE         NULL,
    hosyou             VARCHAR(10)    NULL,
    kouji_kbn          VARCHAR(10)    NULL,
    tiku_code          VARCHAR(10)    NULL,
    tiku_name          VARCHAR(255)   NULL,
    tan_tek_ymd        VARCHAR(30)    NULL,
    tan_tek_ymd2       VARCHAR(30)    NULL,
    sakusei            VARCHAR(30)    NULL,
    shohi_zei          DOUBLE         NULL,
    kyo_hosei          VARCHAR(50)    NULL,
    image_hosei        VARCHAR(50)    NULL,
    gen_hosei          VARCHAR(50)    NULL,
    ipn_hosei          VARCHAR(50)    NULL,
    kouji_kakaku       VARCHAR(50)    NULL,
    kyo_hosei2         VARCHAR(50)    NULL,
    image_hosei2       VARCHAR(50)    NULL,
    gen_hosei2         VARCHAR(50)    NULL,
    ipn_hosei2         VARCHAR(50)    NULL,
    kouji_kakaku2      VARCHAR(50)    NULL,
    yotei_kingaku1     DECIMAL(19,4)  NULL,
    rakusatu_kingaku1  DECIMAL(19,4)  NULL,
    bikou              VARCHAR(255)   NULL,
    shukyu_flag        VARCHAR(10)    NULL,
    shukyu_flag2       VARCHAR(10)    NULL,
    productivity_years DOUBLE         NULL,
    costs_years        DOUBLE         NULL,
    machine_years      DOUBLE         NULL,
    prefectures_code   VARCHAR(10)    NULL,
    insert_id          VARCHAR(50)    NULL,
    update_id          VARCHAR(50)    NULL,
    ict_flag           VARCHAR(10)    NULL,
    ict_flag2          VARCHAR(10)    NULL,
    hotsummer_rate     VARCHAR(50)    NULL,
    hotsummer_rate2    VARCHAR(50)    NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Construction breakdown, direct cost (工事内訳明細・直接工事費).
DROP TABLE IF EXISTS wk_kj_uchiwake_d;
CREATE TABLE wk_kj_uchiwake_d (
    contract_id      INT            NULL,
    work_kbn         INT            NULL,
    type_nbr         INT            NULL,
    kouji_nbr        VARCHAR(20)    NULL,
    nbr              DOUBLE         NULL,
    block_nbr1       DOUBLE         NULL,
    block_nbr2       DOUBLE         NULL,
    block_nbr3       DOUBLE         NULL,
    block_nbr4       DOUBLE         NULL,
    block_nbr5       DOUBLE         NULL,
    meisai_nbr       DOUBLE         NULL,
    kousyu_nbr       DOUBLE         NULL,
    syubetsu_nbr     VARCHAR(20)    NULL,
    meisyo           VARCHAR(255)   NULL,
    kikaku           VARCHAR(255)   NULL,
    tekiyo1          VARCHAR(255)   NULL,
    tekiyo2          VARCHAR(255)   NULL,
    suryo1           DECIMAL(19,4)  NULL,
    suryo2           DECIMAL(19,4)  NULL,
    tani_code        VARCHAR(20)    NULL,
    tani_name        VARCHAR(50)    NULL,
    keijyo_ritsu     DECIMAL(19,4)  NULL,
    roumu            DECIMAL(19,4)  NULL,
    keihi_kbn        VARCHAR(20)    NULL,
    kadou_kbn1       DECIMAL(19,4)  NULL,
    kadou_kbn2       DOUBLE         NULL,
    kadou_kbn3       DOUBLE         NULL,
    kadou_kbn4       DOUBLE         NULL,
    tiku_code        VARCHAR(10)    NULL,
    tan_tek_ymd      VARCHAR(30)    NULL,
    bikou1           VARCHAR(255)   NULL,
    bikou2           VARCHAR(255)   NULL,
    bikou3           VARCHAR(255)   NULL,
    bikou4           VARCHAR(255)   NULL,
    insert_id        VARCHAR(50)    NULL,
    update_id        VARCHAR(50)    NULL,
    shinki_kosyu_flg VARCHAR(10)    NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Construction breakdown, common cost (工事内訳明細・共通費); same columns as wk_kj_uchiwake_d.
DROP TABLE IF EXISTS wk_kj_uchiwake_k;
CREATE TABLE wk_kj_uchiwake_k LIKE wk_kj_uchiwake_d;

-- Work breakdown (施工内訳).
DROP TABLE IF EXISTS wk_kj_sekouchiwake;
CREATE TABLE wk_kj_sekouchiwake (
    contract_id            INT            NULL,
    work_kbn               INT            NULL,
    type_nbr               INT            NULL,
    kouji_nbr              VARCHAR(20)    NULL,
    kouji_meisai_nbr       DOUBLE         NULL,
    kouji_meisai_nbr_subID DOUBLE         NULL,
    uchiwake_nbr           VARCHAR(50)    NULL,
    common_code            VARCHAR(50)    NULL,
    local_code             VARCHAR(50)    NULL,
    meisyo                 VARCHAR(255)   NULL,
    kikaku                 VARCHAR(255)   NULL,
    tekiyo                 VARCHAR(255)   NULL,
    suryo                  DOUBLE         NULL,
    tani_code              VARCHAR(20)    NULL,
    tani_name              VARCHAR(50)    NULL,
    kikai_kouseihi         DOUBLE         NULL,
    roumu_kouseihi         DOUBLE         NULL,
    zairyo_kouseihi        DOUBLE         NULL,
    shijyotanka_kouseihi   DOUBLE         NULL,
    hyojyun_tanka          DECIMAL(19,4)  NULL,
    biko                   VARCHAR(255)   NULL,
    marume_code            VARCHAR(10)    NULL,
    insert_id              VARCHAR(50)    NULL,
    update_id              VARCHAR(50)    NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Work breakdown detail (施工内訳明細).
DROP TABLE IF EXISTS wk_kj_sekouchiwake_d;
CREATE TABLE wk_kj_sekouchiwake_d (
    contract_id            INT            NULL,
    work_kbn               INT            NULL,
    type_nbr               INT            NULL,
    kouji_nbr              VARCHAR(20)    NULL,
    kouji_meisai_nbr       DOUBLE         NULL,
    kouji_meisai_nbr_subID DOUBLE         NULL,
    meisai_gyo_nbr         DOUBLE         NULL,
    uchiwake_nbr           VARCHAR(50)    NULL,
    common_code            VARCHAR(50)    NULL,
    meisyo                 VARCHAR(255)   NULL,
    kikaku                 VARCHAR(255)   NULL,
    tekiyo                 VARCHAR(255)   NULL,
    suryo                  DECIMAL(19,4)  NULL,
    tani_code              VARCHAR(20)    NULL,
    tani_name              VARCHAR(50)    NULL,
    tanka                  DECIMAL(19,4)  NULL,
    kingaku                DECIMAL(19,4)  NULL,
    kouseihi               DECIMAL(19,4)  NULL,
    meisyo_tokyo           VARCHAR(255)   NULL,
    kikaku_tokyo           VARCHAR(255)   NULL,
    tekiyo_tokyo           VARCHAR(255)   NULL,
    tanka_tokyo            DECIMAL(19,4)  NULL,
    bikou1                 VARCHAR(255)   NULL,
    bikou2                 VARCHAR(255)   NULL,
    bikou3                 VARCHAR(255)   NULL,
    zappi_hosei            VARCHAR(10)    NULL,
    insert_id              VARCHAR(50)    NULL,
    update_id              VARCHAR(50)    NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Unit-price condition settings (単価特定条件設定).
DROP TABLE IF EXISTS wk_kj_tanka_tokutei;
CREATE TABLE wk_kj_tanka_tokutei (
    contract_id            INT            NULL,
    work_kbn               INT            NULL,
    type_nbr               INT            NULL,
    kouji_nbr              VARCHAR(20)    NULL,
    kouji_meisai_nbr       DOUBLE         NULL,
    kouji_meisai_nbr_subID DOUBLE         NULL,
    uchiwake_nbr           VARCHAR(50)    NULL,
    sequence               DOUBLE         NULL,
    common_code            VARCHAR(50)    NULL,
    local_code             VARCHAR(50)    NULL,
    type_id                VARCHAR(50)    NULL,
    type_name              VARCHAR(255)   NULL,
    setting_id             DOUBLE         NULL,
    setting_name           VARCHAR(255)   NULL,
    setting_value          VARCHAR(255)   NULL,
    insert_id              VARCHAR(50)    NULL,
    update_id              VARCHAR(50)    NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Unit-price list (単価一覧).
DROP TABLE IF EXISTS wk_kj_tanka_ichiran;
CREATE TABLE wk_kj_tanka_ichiran (
    contract_id    INT            NULL,
    work_kbn       INT            NULL,
    type_nbr       INT            NULL,
    kouji_nbr      VARCHAR(20)    NULL,
    tanka_code     VARCHAR(50)    NULL,
    common_code    VARCHAR(50)    NULL,
    meisyo         VARCHAR(255)   NULL,
    kikaku1        VARCHAR(255)   NULL,
    kikaku2        VARCHAR(255)   NULL,
    tani_code      VARCHAR(20)    NULL,
    tani_name      VARCHAR(50)    NULL,
    tanka          DECIMAL(19,4)  NULL,
    tokusyu_syukei VARCHAR(50)    NULL,
    syukei_kbn     VARCHAR(50)    NULL,
    bikou          VARCHAR(255)   NULL,
    insert_id      VARCHAR(50)    NULL,
    update_id      VARCHAR(50)    NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- ---------------------------------------------------------------------------------------------
-- Stored functions for the MS Access functions the program's SQL calls
-- ---------------------------------------------------------------------------------------------

DROP FUNCTION IF EXISTS Switch;
DROP FUNCTION IF EXISTS StrConv;

DELIMITER //

-- Switch(cond1, val1, cond2, val2): the value of the first true condition, else NULL, as in
-- Access. Only this four-argument form is used (UpdateFunctionAfterImportDataOperator, on the
-- DECIMAL(19,4) columns keijyo_ritsu and roumu).
CREATE FUNCTION Switch(cond1 BOOLEAN, val1 DECIMAL(19,4), cond2 BOOLEAN, val2 DECIMAL(19,4))
RETURNS DECIMAL(19,4)
DETERMINISTIC
BEGIN
    IF cond1 THEN
        RETURN val1;
    END IF;
    IF cond2 THEN
        RETURN val2;
    END IF;
    RETURN NULL;
END //

-- StrConv(text, mode): mode 8 (vbNarrow) turns full-width ASCII (U+FF01-U+FF5E) and the
-- ideographic space (U+3000) into their half-width forms; any other mode returns text unchanged.
CREATE FUNCTION StrConv(txt TEXT CHARACTER SET utf8mb4, mode INT)
RETURNS TEXT CHARACTER SET utf8mb4
DETERMINISTIC
BEGIN
    DECLARE result TEXT CHARACTER SET utf8mb4 DEFAULT '';
    DECLARE ch VARCHAR(1) CHARACTER SET utf8mb4;
    DECLARE cp INT;
    DECLARE i INT DEFAULT 1;
    DECLARE n INT;

    IF txt IS NULL OR mode IS NULL OR mode <> 8 THEN
        RETURN txt;
    END IF;

    SET n = CHAR_LENGTH(txt);
    WHILE i <= n DO
        SET ch = SUBSTRING(txt, i, 1);
        -- The code point of the character (UTF-32 is big-endian, 4 bytes a character).
        SET cp = CONV(HEX(CONVERT(ch USING utf32)), 16, 10);
        IF cp BETWEEN 65281 AND 65374 THEN          -- U+FF01 .. U+FF5E
            SET ch = CHAR(cp - 65248 USING utf8mb4); -- U+0021 .. U+007E
        ELSEIF cp = 12288 THEN                      -- U+3000
            SET ch = ' ';
        END IF;
        SET result = CONCAT(result, ch);
        SET i = i + 1;
    END WHILE;
    RETURN result;
END //

DELIMITER ;

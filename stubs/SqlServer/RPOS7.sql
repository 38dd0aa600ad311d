-- SQL Server stand-in for PriceUpdate: schema and seed of the suite's database (RPOS7), in SQLite.
-- Every new database name is made from this script. Prices follow
-- selling price = cost x (1 + (base + colourant margin)/100) x (1 + tax%/100), rounded to 2 places.
CREATE TABLE sys_procedures (name TEXT COLLATE NOCASE PRIMARY KEY);
INSERT INTO sys_procedures VALUES ('SP_PriceUpdate'), ('MarginUpdate'), ('InsertMarginResetItem'),
  ('InsertMarginReset'), ('MarginRecalculateItem'), ('MarginRecalculate');

CREATE TABLE med_category_dtl (mcd_cat_code INT, mcd_cat_name NVARCHAR(100) COLLATE NOCASE, mcd_cat_aname NVARCHAR(30) COLLATE NOCASE);
INSERT INTO med_category_dtl VALUES
  (1, 'ACME', 'MIH_CATEGORY_6'), (2, 'Colorama', 'MIH_CATEGORY_6'), (3, 'NA', 'MIH_CATEGORY_6'),
  (1, 'Emulsion', 'MIH_CATEGORY_2'), (2, 'Enamel', 'MIH_CATEGORY_2'), (3, 'Primer', 'MIH_CATEGORY_2'),
  (1, 'White', 'MIH_CATEGORY_4'), (2, 'Pastel', 'MIH_CATEGORY_4'), (3, 'Deep', 'MIH_CATEGORY_4'),
  (1, 'M1', 'MIH_CATEGORY_3'), (2, 'M2', 'MIH_CATEGORY_3'), (3, 'M3', 'MIH_CATEGORY_3');

CREATE TABLE med_tax_mast (mtm_tax_code INT PRIMARY KEY, mtm_tngst_rate DECIMAL(18,4));
INSERT INTO med_tax_mast VALUES (12, 12), (18, 18);

CREATE TABLE med_item_hdr (mih_item_code INT PRIMARY KEY, mih_item_name NVARCHAR(100) COLLATE NOCASE,
  mih_category_6 INT, mih_category_2 INT, mih_category_4 INT, mih_category_3 INT, mih_saletax_code INT,
  mih_cost DECIMAL(18,4), mih_base_margin DECIMAL(18,4), mih_color_margin DECIMAL(18,4),
  mih_mrp DECIMAL(18,4), mih_max_rate DECIMAL(18,4));
-- code, name, company, product, base, margin column, tax, cost, base margin, colourant margin, 0,
-- and in mih_max_rate for now: the margin headroom that sets the MRP below.
INSERT INTO med_item_hdr VALUES
  (1, 'SPECIAL ITEM', 3, 3, 1, 1, 18, 10, 0, 0, 0, 100),
  (2, 'ACME EMULSION WHITE 1L', 1, 1, 1, 1, 18, 100, 20, 5, 0, 15),
  (3, 'ACME EMULSION WHITE 4L', 1, 1, 1, 2, 18, 120, 22, 5, 0, 60),
  (4, 'ACME EMULSION PASTEL 1L', 1, 1, 2, 1, 12, 90, 18, 4, 0, 20),
  (5, 'ACME ENAMEL WHITE 1L', 1, 2, 1, 3, 18, 200, 25, 3, 0, 50),
  (6, 'ACME ENAMEL DEEP 1L', 1, 2, 3, 2, 18, 150, 15, 6, 0, 10),
  (7, 'COLORAMA EMULSION WHITE 1L', 2, 1, 1, 1, 12, 110, 20, 5, 0, 25),
  (8, 'COLORAMA EMULSION DEEP 1L', 2, 1, 3, 3, 18, 95, 17, 5, 0, 70),
  (9, 'COLORAMA PRIMER WHITE 1L', 2, 3, 1, 1, 12, 60, 10, 2, 0, 12),
  (10, 'COLORAMA PRIMER PASTEL 1L', 2, 3, 2, 2, 12, 70, 12, 2, 0, 40),
  (11, 'NA PRIMER WHITE 1L', 3, 3, 1, 1, 18, 50, 10, 0, 0, 30),
  (12, 'ACME PRIMER DEEP 1L', 1, 3, 3, 3, 18, 80, 14, 3, 0, 45),
  (13, 'COLORAMA ENAMEL PASTEL 1L', 2, 2, 2, 2, 18, 175, 21, 4, 0, 18);
UPDATE med_item_hdr SET mih_max_rate = round(mih_cost * (1 + (mih_base_margin + mih_color_margin + mih_max_rate) / 100.0)
  * (1 + ifnull((SELECT mtm_tngst_rate FROM med_tax_mast WHERE mtm_tax_code = mih_saletax_code), 0) / 100.0), 2);

CREATE TABLE med_shade_card (msc_parent_item_code INT, msc_search_item_name NVARCHAR(100) COLLATE NOCASE,
  msc_cost DECIMAL(18,4), msc_base_margin DECIMAL(18,4), msc_color_margin DECIMAL(18,4),
  msc_mrp DECIMAL(18,4), msc_max_rate DECIMAL(18,4));
-- parent, name, cost, base margin (the parent's), own colourant margin, 0, headroom (as above)
INSERT INTO med_shade_card VALUES
  (2, 'ACME EMULSION WHITE 1L SKY BLUE', 105, 20, 8, 0, 20),
  (2, 'ACME EMULSION WHITE 1L LEMON', 102, 20, 6, 0, 50),
  (4, 'ACME EMULSION PASTEL 1L PEACH', 93, 18, 7, 0, 25),
  (7, 'COLORAMA EMULSION WHITE 1L MINT', 112, 20, 9, 0, 14),
  (8, 'COLORAMA EMULSION DEEP 1L RED', 99, 17, 10, 0, 60),
  (13, 'COLORAMA ENAMEL PASTEL 1L ROSE', 180, 21, 8, 0, 22);
UPDATE med_shade_card SET msc_max_rate = round(msc_cost * (1 + (msc_base_margin + msc_color_margin + msc_max_rate) / 100.0)
  * (1 + ifnull((SELECT mtm_tngst_rate FROM med_tax_mast JOIN med_item_hdr ON mtm_tax_code = mih_saletax_code
                 WHERE mih_item_code = msc_parent_item_code), 0) / 100.0), 2);

CREATE TABLE med_margin_reset (mmr_item_code INT, mmr_item_name NVARCHAR(100) COLLATE NOCASE,
  mmr_sp DECIMAL(18,4), mmr_max_rate DECIMAL(18,4), mmr_prev_base_margin DECIMAL(18,4), mmr_base_margin DECIMAL(18,4),
  mmr_prevcolor_margin DECIMAL(18,4), mmr_color_margin DECIMAL(18,4),
  mmr_col6 NVARCHAR(100) COLLATE NOCASE, mmr_col2 NVARCHAR(100) COLLATE NOCASE, mmr_col4 NVARCHAR(100) COLLATE NOCASE);

CREATE TABLE Med_Margin_log (MML_Start_Time DATETIME, MML_End_Time DATETIME, MML_Tot_Rows INT, MML_EMP_ID INT);

CREATE TABLE med_grid_layoutAP (mgl_is_default INT, mgl_value NTEXT);

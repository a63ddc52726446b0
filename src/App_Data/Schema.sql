-- Tables that the page's data layer reads and writes. Purchase orders (ph_po) and goods received (ph_grn)
-- are made by other parts of the larger program.
CREATE TABLE fin_year (fy_code varchar(10) PRIMARY KEY, fy_from date NOT NULL, fy_to date NOT NULL);
CREATE TABLE ph_storeparameter (ps_store varchar(10), ps_mhcode varchar(10), psn_purissdays integer NOT NULL, PRIMARY KEY (ps_store, ps_mhcode));
CREATE TABLE ph_supplier (su_code varchar(20) PRIMARY KEY, suc_name varchar(100) NOT NULL);
CREATE TABLE ph_medcategory (mc_code varchar(20) PRIMARY KEY, mcc_desc varchar(100) NOT NULL, mcc_alias varchar(50));
CREATE TABLE ph_medgroup (mg_code varchar(20) PRIMARY KEY, mgc_desc varchar(100) NOT NULL, mgc_alias varchar(50));
CREATE TABLE ph_generic (cm_code varchar(20) PRIMARY KEY, cmc_desc varchar(200) NOT NULL, cmc_alias varchar(50));
CREATE TABLE ph_item (it_code varchar(20) PRIMARY KEY, itc_desc varchar(200) NOT NULL, itc_alias varchar(50),
  mc_code varchar(20) REFERENCES ph_medcategory, mg_code varchar(20) REFERENCES ph_medgroup, cm_code varchar(20) REFERENCES ph_generic);
CREATE TABLE ph_itemstore (it_code varchar(20) REFERENCES ph_item, st_code varchar(10), itn_qoh numeric NOT NULL DEFAULT 0,
  pha_stock numeric NOT NULL DEFAULT 0, itn_reminlvl numeric NOT NULL DEFAULT 0, itn_remedlvl numeric NOT NULL DEFAULT 0,
  itn_remaxlvl numeric NOT NULL DEFAULT 0, PRIMARY KEY (it_code, st_code));
CREATE TABLE ph_po (po_no varchar(20), it_code varchar(20) REFERENCES ph_item, pod_date timestamp NOT NULL, su_code varchar(20) REFERENCES ph_supplier,
  st_code varchar(10), pon_actqty numeric NOT NULL, pon_actfree numeric NOT NULL DEFAULT 0, pdn_rate numeric NOT NULL, PRIMARY KEY (po_no, it_code));
CREATE TABLE ph_grn (po_no varchar(20), it_code varchar(20), pdn_date timestamp NOT NULL, pdn_qty numeric NOT NULL,
  pdn_free numeric NOT NULL DEFAULT 0, pdn_rate numeric NOT NULL, FOREIGN KEY (po_no, it_code) REFERENCES ph_po);
CREATE TABLE ph_indent (inm_no serial PRIMARY KEY, inm_date timestamp NOT NULL, inm_oucode varchar(10), inm_type varchar(1),
  inm_remarks varchar(200), inm_cancel varchar(1), inm_user varchar(20), inm_store varchar(10), inm_mark varchar(1),
  inm_finyear varchar(10), inm_mhcode varchar(10));
CREATE TABLE ph_indentdet (ind_inno integer REFERENCES ph_indent, ind_slno integer, ind_item varchar(20), ind_qty numeric,
  ind_store varchar(10), ind_mark varchar(1), ind_marklevel varchar(1), ind_supplier varchar(20), ind_rate numeric,
  ind_ordqty numeric, ind_itnslno varchar(10), ind_mhcode varchar(10), PRIMARY KEY (ind_inno, ind_slno));
-- or_qoh to or_reorder hold the figures as the page shows them.
CREATE TABLE ph_order (in_no integer REFERENCES ph_indent, or_incslno integer, or_date timestamp NOT NULL, or_item varchar(20),
  or_rate numeric, or_qoh text, or_phqoh text, or_minimum text, or_medium text, or_maximum text, or_reorder text,
  orn_manual numeric, orn_free numeric, or_supplier varchar(20) REFERENCES ph_supplier, or_store varchar(10),
  or_finyear varchar(10), or_mhcode varchar(10), PRIMARY KEY (in_no, or_incslno));

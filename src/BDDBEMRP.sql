-- Company database of the MRP run (SQLite). sqlite3 company.db < BDDBEMRP.sql makes an empty one.
-- Dates are TEXT yyyy-MM-dd; flags TEXT ("S"/"N" and the other letters the code tests).

-- Settings store (the "registry" options): program, section, subsection, option; keys compared without case.
CREATE TABLE REGISTRO (reg_programma TEXT, reg_sezione TEXT, reg_sottosez TEXT, reg_opzione TEXT, reg_valore TEXT);
-- Saved option sets of a program, one row per option of a set.
CREATE TABLE IMPOSTAZIONI (imp_programma TEXT, imp_nome TEXT, imp_opzione TEXT, imp_valore TEXT);
-- Last instance id given for each work table.
CREATE TABLE TABINSTID (tii_tabella TEXT PRIMARY KEY, tii_ultimo INTEGER);
-- Activity log.
CREATE TABLE ACTLOG (codditt TEXT, al_data TEXT, al_programma TEXT, al_programma2 TEXT, al_rif1 TEXT, al_rif2 TEXT,
  al_tipo TEXT, al_stato TEXT, al_testo TEXT);
-- Company data: date of the last closing of progressive totals.
CREATE TABLE TABANAZ (codditt TEXT, tb_dtulap TEXT);
-- Cost parameters: price list of loaded materials.
CREATE TABLE TABPEAC (codditt TEXT, tb_listcstd INTEGER);
-- Seasons.
CREATE TABLE TABSTAG (codditt TEXT, tb_codstag INTEGER, tb_desstag TEXT);
-- Variants.
CREATE TABLE TABVARI (codditt TEXT, tb_codvari TEXT, tb_desvari TEXT);
-- Values of the variants.
CREATE TABLE TABVALV (codditt TEXT, tb_codvari TEXT, tb_valvari TEXT, tb_desvalv TEXT);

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
-- Alerts of the programs (CLELBMENU.Verifica_Genera_Alert): company, program, alert type, message.
CREATE TABLE ALERT (codditt TEXT, alr_programma TEXT, alr_tipo INTEGER, alr_messaggio TEXT);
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
-- Below: the master, document and work tables of the batch MRP run.
-- Dates are TEXT yyyy-MM-dd. Work tables (ZZ*/TT*) are scoped by codditt and, for TT*, instid.
-- Settings, instance ids, activity log, alerts and the simple lookup tables (REGISTRO, IMPOSTAZIONI, TABINSTID,
-- ACTLOG, ALERT, TABANAZ, TABPEAC, TABSTAG, TABVARI, TABVALV) are at the top of this file.

-- ===================== Master tables =====================

-- Article master.
CREATE TABLE ARTICO (
  codditt TEXT, ar_codart TEXT, ar_descr TEXT, ar_desint TEXT, ar_note TEXT,
  ar_unmis TEXT, ar_unmis2 TEXT, ar_confez2 TEXT, ar_um4 TEXT, ar_umdapra TEXT, ar_umpdapra TEXT,
  ar_conver NUMERIC, ar_qtacon2 NUMERIC, ar_conv4 NUMERIC,     -- ar_unmis held by one ar_unmis2 / ar_confez2 / ar_um4
  ar_tipoart TEXT,                                   -- P finished, S semi-finished, M raw material, F phantom
  ar_inven TEXT DEFAULT 'S',                         -- S = inventory article (bIncludiArtNoInventario)
  ar_tipoopz TEXT, ar_gesvar TEXT, ar_codvar1 TEXT, ar_codmod TEXT, ar_valvar1 TEXT, ar_valvar2 TEXT,
  ar_annotc INTEGER, ar_codstag INTEGER,
  ar_forn INTEGER, ar_forn2 INTEGER, ar_ripriord TEXT, ar_rrfence INTEGER, ar_fcorrlt NUMERIC, ar_fpfence NUMERIC,
  ar_ggant INTEGER, ar_ggpost INTEGER, ar_magprod INTEGER, ar_magstock INTEGER,
  ar_gesfasi TEXT DEFAULT 'N', ar_ultfase INTEGER, ar_coddb TEXT, ar_codtagl INTEGER,
  ar_gescomm TEXT DEFAULT 'N', ar_consmrp TEXT DEFAULT 'S',
  ar_polriord TEXT, ar_scomin NUMERIC, ar_scomax NUMERIC, ar_minord NUMERIC, ar_sublotto NUMERIC, ar_maxlotto NUMERIC,
  ar_perragg TEXT, ar_ggragg INTEGER,
  ar_codiva INTEGER, ar_controa INTEGER, ar_contros INTEGER, ar_controp INTEGER, ar_perqta NUMERIC, ar_pesoca NUMERIC,
  ar_famprod TEXT, ar_clascon INTEGER, ar_numecr INTEGER,
  ar_fascialiv INTEGER,                              -- level band (CreaLLCDaFasLiv8_1)
  ar_llcode INTEGER                                  -- stored low-level code (read back as zln_llcode)
);

-- Per-size reorder data of an article (sizes and colours; sizes 01..10).
CREATE TABLE ARTICOTC (
  codditt TEXT, art_codart TEXT,
  art_sm01 NUMERIC, art_sm02 NUMERIC, art_sm03 NUMERIC, art_sm04 NUMERIC, art_sm05 NUMERIC, art_sm06 NUMERIC, art_sm07 NUMERIC, art_sm08 NUMERIC, art_sm09 NUMERIC, art_sm10 NUMERIC, 
  art_sx01 NUMERIC, art_sx02 NUMERIC, art_sx03 NUMERIC, art_sx04 NUMERIC, art_sx05 NUMERIC, art_sx06 NUMERIC, art_sx07 NUMERIC, art_sx08 NUMERIC, art_sx09 NUMERIC, art_sx10 NUMERIC, 
  art_mo01 NUMERIC, art_mo02 NUMERIC, art_mo03 NUMERIC, art_mo04 NUMERIC, art_mo05 NUMERIC, art_mo06 NUMERIC, art_mo07 NUMERIC, art_mo08 NUMERIC, art_mo09 NUMERIC, art_mo10 NUMERIC
);

-- Article data per warehouse and phase (reorder policy, grouping).
CREATE TABLE ARTMAGA (
  codditt TEXT, am_codart TEXT, am_codmaga INTEGER, am_fase INTEGER,
  am_polriord TEXT, am_scomin NUMERIC, am_scomax NUMERIC, am_minord NUMERIC, am_sublotto NUMERIC, am_maxlotto NUMERIC,
  am_perragg TEXT, am_ggragg INTEGER
);

-- Per-size reorder data per article/warehouse/phase (sizes 01..10).
CREATE TABLE ARTMATC (
  codditt TEXT, amt_codart TEXT, amt_codmaga INTEGER, amt_fase INTEGER,
  amt_sm01 NUMERIC, amt_sm02 NUMERIC, amt_sm03 NUMERIC, amt_sm04 NUMERIC, amt_sm05 NUMERIC, amt_sm06 NUMERIC, amt_sm07 NUMERIC, amt_sm08 NUMERIC, amt_sm09 NUMERIC, amt_sm10 NUMERIC, 
  amt_sx01 NUMERIC, amt_sx02 NUMERIC, amt_sx03 NUMERIC, amt_sx04 NUMERIC, amt_sx05 NUMERIC, amt_sx06 NUMERIC, amt_sx07 NUMERIC, amt_sx08 NUMERIC, amt_sx09 NUMERIC, amt_sx10 NUMERIC, 
  amt_mo01 NUMERIC, amt_mo02 NUMERIC, amt_mo03 NUMERIC, amt_mo04 NUMERIC, amt_mo05 NUMERIC, amt_mo06 NUMERIC, amt_mo07 NUMERIC, amt_mo08 NUMERIC, amt_mo09 NUMERIC, amt_mo10 NUMERIC
);

-- Article data per phase (lead times, per-phase low-level code).
CREATE TABLE ARTFASI (
  codditt TEXT, af_codart TEXT, af_fase INTEGER, af_rrfence INTEGER, af_fcorrlt NUMERIC, af_llcode INTEGER
);

-- Article descriptions per language (name taken from LeggiDescrFromArtval).
CREATE TABLE ARTVAL (
  codditt TEXT, ax_codart TEXT, ax_codling INTEGER, ax_descr TEXT, ax_desint TEXT, ax_note TEXT
);

-- Supplier split of an article's supply (name picked: the code names none); rows used in ascending caf_riga.
CREATE TABLE RIPFORN (
  codditt TEXT, caf_codart TEXT, caf_riga INTEGER, caf_conto INTEGER, caf_percrip NUMERIC
);

-- Warehouses.
CREATE TABLE TABMAGA (
  codditt TEXT, tb_codmaga INTEGER, tb_desmaga TEXT,
  tb_flclavo TEXT DEFAULT ' ',                       -- F/X subcontractor or transit warehouse, ' ' own
  tb_magconto INTEGER,                               -- account (supplier/subcontractor) owning the warehouse
  tb_appscmin TEXT DEFAULT 'S', tb_applotti TEXT DEFAULT 'S',
  tb_escmrp TEXT DEFAULT 'N',                        -- S = warehouse excluded from MRP (CreaDispSca8_17, CreaDomind8_17)
  tb_magass INTEGER                                  -- assimilated warehouse that absorbs this one, 0 = none
);

-- Customers and suppliers (accounts).
CREATE TABLE ANAGRA (
  codditt TEXT, an_conto INTEGER, an_descr1 TEXT, an_valuta INTEGER, an_codese INTEGER, an_listino INTEGER,
  an_clascon INTEGER, an_codling INTEGER
);

-- Contra-account codes (ValCodiceDb "TABCOVE").
CREATE TABLE TABCOVE (
  codditt TEXT, tb_codcove INTEGER, tb_descove TEXT, tb_concova INTEGER
);

-- Bill of materials rows (name picked: the code names none); db_coddb = ar_coddb of the parent.
CREATE TABLE DISTBAS (
  codditt TEXT, db_coddb TEXT, db_riga INTEGER,
  db_codart TEXT,                                    -- component
  db_coeff NUMERIC, db_unmis TEXT, db_misura1 NUMERIC, db_misura2 NUMERIC, db_misura3 NUMERIC,
  db_datini TEXT, db_datfin TEXT,                    -- validity
  db_fase INTEGER,                                   -- parent phase that uses the component
  db_fasecomp INTEGER,                               -- phase of the component taken
  db_magimp INTEGER,                                 -- commitment warehouse, 0 = parent's
  db_fantasma TEXT DEFAULT 'N',                      -- S = phantom link
  db_forterz TEXT DEFAULT 'N',                       -- S = supplied by the subcontractor
  db_interr TEXT DEFAULT 'N',                        -- S = stop the explosion here (strInterrAlb)
  db_commeca INTEGER,                                -- 0 = any job (bUsaFiltroCommessa)
  db_codpadre TEXT,                                  -- '' = any parent (bUsaFiltroPadre)
  db_note TEXT
);

-- Routing: phases of a BOM code (name picked from LeggiMagcentFromCicli).
CREATE TABLE CICLI (
  codditt TEXT, dd_coddb TEXT, dd_fase INTEGER, dd_codcent INTEGER, dd_codlavo INTEGER,
  dd_tempatt NUMERIC, dd_tempese NUMERIC, dd_perqta NUMERIC, dd_relazsuc TEXT,
  dd_terzista TEXT,                                  -- S/E subcontract phase or chain stop, else ' '
  dd_magtran INTEGER, dd_magcent INTEGER, dd_note TEXT,
  dd_datini TEXT, dd_datfin TEXT, dd_commeca INTEGER  -- validity and job filter
);

-- Work centres (name picked); tb_concova comes from TABCOVE joined on tb_ccodcontr.
CREATE TABLE TABCENT (
  codditt TEXT, tb_codcent INTEGER, tb_descent TEXT,
  tb_cmacora NUMERIC, tb_cmacoratt NUMERIC, tb_pagaora NUMERIC, tb_pagaoratt NUMERIC,
  tb_ccodcontr INTEGER, tb_ccodcena INTEGER
);

-- Currencies (name picked): amount decimals; tb_codvalu 0 = company currency.
CREATE TABLE TABVALU (
  codditt TEXT, tb_codvalu INTEGER, tb_desvalu TEXT, tb_decimp INTEGER
);

-- Exchange rates per currency and date (name picked), common to the companies (CercaCambioDiOggi gets none):
-- units of the currency for one unit of the company's currency.
CREATE TABLE CAMBI (
  cb_codvalu INTEGER, cb_data TEXT, cb_cambio NUMERIC
);

-- Price lists (name picked); 0 / '' in a key column = any, but lc_codvalu is the currency of the price (0 company's).
CREATE TABLE LISTINI (
  codditt TEXT, lc_listino INTEGER, lc_codart TEXT, lc_conto INTEGER, lc_codvalu INTEGER, lc_unmis TEXT,
  lc_fase INTEGER, lc_codlavo INTEGER, lc_datini TEXT, lc_datfin TEXT, lc_daquant NUMERIC,
  lc_prezzo NUMERIC, lc_prznet TEXT DEFAULT 'N'
);

-- Discounts by article/article class and supplier/supplier class (name picked); 0 / '' = any.
CREATE TABLE SCONTI (
  codditt TEXT, so_codart TEXT, so_clscar INTEGER, so_conto INTEGER, so_clscan INTEGER, so_listino INTEGER,
  so_datini TEXT, so_datfin TEXT, so_daquant NUMERIC,
  so_sconto1 NUMERIC, so_sconto2 NUMERIC, so_sconto3 NUMERIC, so_sconto4 NUMERIC, so_sconto5 NUMERIC, so_sconto6 NUMERIC
);

-- ===================== Documents read by steps 3 and 4 =====================

-- Stock on hand per article/warehouse/phase/job (name picked).
CREATE TABLE ESISTENZE (
  codditt TEXT, es_codart TEXT, es_codmaga INTEGER, es_fase INTEGER, es_commeca INTEGER,
  es_esist NUMERIC, es_prenot NUMERIC                -- stock on hand, reserved (both in primary unit)
);

-- Order headers (name picked). ot_tipork: R customer order, V open customer order, # job commitment,
-- O supplier order, $ open supplier order, H production order, X transfer commitment.
CREATE TABLE ORDTES (
  codditt TEXT, ot_tipork TEXT, ot_anno INTEGER, ot_serie TEXT, ot_numord INTEGER,
  ot_conto INTEGER, ot_datdoc TEXT, ot_flconf TEXT   -- S confirmed, N not confirmed
);

-- Order lines (name picked). Same or_tipork as the header, plus Y = component commitment of an H order.
-- X lines: or_codmaga = issuing warehouse, or_magaz2 = receiving warehouse.
CREATE TABLE ORDRIG (
  codditt TEXT, or_tipork TEXT, or_anno INTEGER, or_serie TEXT, or_numord INTEGER, or_riga INTEGER,
  or_codart TEXT, or_descr TEXT, or_codmaga INTEGER, or_magaz2 INTEGER, or_fase INTEGER,
  or_commeca INTEGER, or_subcommeca TEXT, or_datcons TEXT, or_lotto INTEGER,
  or_unmis TEXT, or_ump TEXT, or_colli NUMERIC, or_quant NUMERIC,    -- qty in or_unmis / in or_ump
  or_quaeva NUMERIC, or_quapre NUMERIC,                              -- delivered, reserved (or_ump)
  or_flevas TEXT DEFAULT 'N',                                        -- S = line closed
  or_misura1 NUMERIC, or_misura2 NUMERIC, or_misura3 NUMERIC
);

-- Production lists (name picked from the LISTPROD constant); lp_progr is the row id carried as progrlp.
CREATE TABLE LISTPROD (
  codditt TEXT, lp_codlpro INTEGER, lp_progr INTEGER, lp_codart TEXT, lp_codmaga INTEGER, lp_fase INTEGER,
  lp_datcons TEXT, lp_commeca INTEGER, lp_subcommeca TEXT, lp_unmis TEXT, lp_ump TEXT,
  lp_colli NUMERIC, lp_quant NUMERIC, lp_quaeva NUMERIC, lp_misura1 NUMERIC, lp_misura2 NUMERIC, lp_misura3 NUMERIC
);

-- Project tasks of a job (name picked from the PMTASK constant).
CREATE TABLE PMTASK (
  codditt TEXT, tsk_commeca INTEGER, tsk_taskid INTEGER, tsk_tipotask TEXT,
  tsk_rilasc TEXT,                                   -- S = released
  tsk_prevconf TEXT                                  -- S = estimate confirmed
);

-- Internal procurement lines of project tasks (name picked).
CREATE TABLE PMAPPROV (
  codditt TEXT, pa_commeca INTEGER, pa_taskid INTEGER, pa_riga INTEGER, pa_codart TEXT, pa_codmaga INTEGER,
  pa_fase INTEGER, pa_datcons TEXT, pa_subcommeca TEXT, pa_unmis TEXT, pa_ump TEXT,
  pa_colli NUMERIC, pa_quant NUMERIC, pa_quaeva NUMERIC, pa_misura1 NUMERIC, pa_misura2 NUMERIC, pa_misura3 NUMERIC
);

-- ===================== Order proposals (final) =====================

-- Order proposals. ol_tipork: O supplier order, H production order, X transfer, Y component of an H.
CREATE TABLE ORDLIST (
  codditt TEXT, ol_progr INTEGER, ol_tipork TEXT, ol_stato TEXT DEFAULT ' ',   -- ' ' real, X temporary
  ol_flconf TEXT DEFAULT 'N',                        -- S confirmed by the user, N generated
  ol_codstab INTEGER,                                -- plant
  ol_conto INTEGER, ol_codart TEXT, ol_descr TEXT, ol_desint TEXT,
  ol_magaz INTEGER, ol_magaz2 INTEGER, ol_magimp INTEGER, ol_datcons TEXT, ol_datord TEXT, ol_datdoc TEXT,
  ol_unmis TEXT, ol_ump TEXT, ol_colli NUMERIC, ol_quant NUMERIC,
  ol_commeca INTEGER, ol_subcommeca TEXT, ol_codclie INTEGER,
  ol_progrfs INTEGER,                                -- generating requirement (ZZFABSEC ttn_progr)
  ol_progrpad INTEGER,                               -- Y lines: the H proposal they belong to
  ol_misura1 NUMERIC, ol_misura2 NUMERIC, ol_misura3 NUMERIC, ol_fase INTEGER, ol_pmtaskid INTEGER,
  ol_flragg TEXT,                                    -- S may be merged, N split over suppliers
  ol_note TEXT, ol_tctaglia TEXT, ol_tcindtagl INTEGER, ol_codlavo INTEGER,
  ol_prezzo NUMERIC, ol_prezvalc NUMERIC, ol_prelist NUMERIC, ol_perqta NUMERIC,
  ol_scont1 NUMERIC, ol_scont2 NUMERIC, ol_scont3 NUMERIC, ol_scont4 NUMERIC, ol_scont5 NUMERIC, ol_scont6 NUMERIC,
  ol_codiva INTEGER, ol_controp INTEGER, ol_concova INTEGER, ol_famprod TEXT,
  ol_valore NUMERIC, ol_valorev NUMERIC, ol_codvalu INTEGER, ol_cambio NUMERIC,
  ol_numecr INTEGER, ol_prznetum TEXT, ol_prznet TEXT
);

-- Per-size quantities of an order proposal (one row per size).
CREATE TABLE ORDLISTTC (
  codditt TEXT, ol_progr INTEGER, ol_tcindtagl INTEGER, ol_quant NUMERIC
);

-- Phases of a production proposal (name picked; final twin of TTZZATT).
CREATE TABLE ORDLISTATT (
  codditt TEXT, za_progr INTEGER, za_fase INTEGER, za_coddb TEXT, za_codlavo INTEGER, za_riserva INTEGER,
  za_tempatt NUMERIC, za_tempese NUMERIC, za_datini TEXT, za_datfin TEXT, za_quant NUMERIC,
  za_progrsucc INTEGER, za_fasesucc INTEGER, za_relazsuc TEXT, za_progrolsucc INTEGER,
  za_annosucc INTEGER, za_seriesucc TEXT, za_numordsucc INTEGER, za_rigasucc INTEGER,
  za_terzista TEXT, za_note TEXT
);

-- Resources/costs of a production-proposal phase (name picked; final twin of TTZZASS).
CREATE TABLE ORDLISTASS (
  codditt TEXT, zs_progr INTEGER, zs_fase INTEGER, zs_codcent INTEGER, zs_valcont NUMERIC, zs_valpaga NUMERIC,
  zs_ccodcontr INTEGER, zs_concova INTEGER, zs_ccodcena INTEGER,
  zs_cmacora NUMERIC, zs_pagaora NUMERIC, zs_pagaoratt NUMERIC, zs_cmacoratt NUMERIC
);

-- ===================== Work tables of the run =====================

-- Independent demand built in step 4 (name picked; prefix tti_ from the code).
CREATE TABLE ZZDOMIND (
  codditt TEXT, instid INTEGER, tti_progr INTEGER, tti_codart TEXT, tti_codmaga INTEGER, tti_faseterz INTEGER,
  tti_datord TEXT, tti_datcons TEXT, tti_commeca INTEGER, tti_commecaord INTEGER, tti_subcommeca TEXT,
  tti_codclie INTEGER, tti_lotto INTEGER, tti_unmis TEXT, tti_ump TEXT, tti_colli NUMERIC, tti_quant NUMERIC,
  tti_misura1 NUMERIC, tti_misura2 NUMERIC, tti_misura3 NUMERIC,
  tti_tipork TEXT, tti_anno INTEGER, tti_serie TEXT, tti_numord INTEGER, tti_riga INTEGER,
  tti_progrol INTEGER, tti_progrlp INTEGER, tti_progrpv INTEGER, tti_taskid INTEGER,
  tti_tctaglia TEXT, tti_tcindtagl INTEGER, tti_descr1 TEXT, tti_coddb TEXT,
  tti_totgg INTEGER DEFAULT 0                        -- 1 = reorder-point row (becomes ttn_totgg)
);

-- Primary requirements (InsertZZFabPri args 2-24, plus what CreaFabPri8_2 copies from ZZDOMIND; prefix ttp_ picked).
CREATE TABLE ZZFABPRI (
  codditt TEXT, instid INTEGER, ttp_progr INTEGER,
  ttp_codart TEXT, ttp_codmaga INTEGER, ttp_datcons TEXT,
  ttp_tipork TEXT, ttp_anno INTEGER, ttp_serie TEXT, ttp_numord INTEGER, ttp_riga INTEGER,
  ttp_progrlp INTEGER, ttp_progrpv INTEGER, ttp_unmis TEXT, ttp_ump TEXT, ttp_colli NUMERIC, ttp_quant NUMERIC,
  ttp_commeca INTEGER, ttp_subcommeca TEXT, ttp_lotto INTEGER, ttp_codclie INTEGER, ttp_datval TEXT,
  ttp_misura1 NUMERIC, ttp_misura2 NUMERIC, ttp_misura3 NUMERIC,
  ttp_riga2 INTEGER,                                 -- arg 24: row reference when there is no order number
  ttp_datord TEXT, ttp_faseterz INTEGER, ttp_commecaord INTEGER, ttp_progrol INTEGER, ttp_taskid INTEGER,
  ttp_tctaglia TEXT, ttp_tcindtagl INTEGER, ttp_descr1 TEXT, ttp_totgg INTEGER DEFAULT 0
);

-- Secondary (netted) requirements: InsertZZFabSec args 2-62 in order, then the generated/updated columns.
CREATE TABLE ZZFABSEC (
  codditt TEXT, instid INTEGER, ttn_progr INTEGER,
  ttn_codart TEXT, ttn_codmaga INTEGER, ttn_datcons TEXT, ttn_alfa TEXT, ttn_datord TEXT,
  ttn_unmis TEXT, ttn_ump TEXT, ttn_colli NUMERIC, ttn_quant NUMERIC, ttn_commeca INTEGER, ttn_subcommeca TEXT,
  ttn_datval TEXT, ttn_codclie INTEGER, ttn_magimp INTEGER, ttn_tipofab TEXT, ttn_progrfs INTEGER,
  ttn_riserva1 INTEGER, ttn_riserva2 INTEGER,        -- args 18-19, always 0
  ttn_misura1 NUMERIC, ttn_misura2 NUMERIC, ttn_misura3 NUMERIC,
  ttn_fascialiv INTEGER, ttn_commecaord INTEGER, ttn_subcommeord TEXT, ttn_codpadre TEXT, ttn_codpadref TEXT,
  ttn_tipork TEXT, ttn_anno INTEGER, ttn_serie TEXT, ttn_numord INTEGER, ttn_riga INTEGER,
  ttn_progrlp INTEGER, ttn_progrpv INTEGER,
  ttn_codmagapadr INTEGER, ttn_ultmaga INTEGER, ttn_ultmagapadr INTEGER, ttn_proven TEXT, ttn_liv INTEGER,
  ttn_gesvarroot TEXT, ttn_gesvarpadr TEXT, ttn_tiporoot TEXT, ttn_tipopadr TEXT, ttn_interralb TEXT,
  ttn_rigaprogr INTEGER, ttn_progrfb INTEGER, ttn_fase2 INTEGER, ttn_ordmax TEXT, ttn_ordmax2 TEXT,
  ttn_riserva3 INTEGER,                              -- arg 50, always 0
  ttn_progrol INTEGER, ttn_magroot INTEGER, ttn_magnorm INTEGER, ttn_fase1 INTEGER, ttn_taskid INTEGER,
  ttn_faseterz INTEGER, ttn_tctaglia TEXT, ttn_tcindtagl INTEGER, ttn_tctagliap TEXT, ttn_tcindtaglp INTEGER,
  ttn_tctagliapf TEXT, ttn_tcindtaglpf INTEGER,
  ttn_descr1 TEXT, ttn_totgg INTEGER DEFAULT 0       -- 1 = reorder-point row
);

-- Time-phased availability: InsertZZDispSca args 2-37 in order, then the generated/updated columns.
-- ttd_tipo: A stock, $ open supplier order, B supplier order, C production order, D transfer (receipt),
-- E/F/G supplier/production/transfer proposal, S/T demand (level 0/deeper), U/L transfer out/in,
-- H/J purchase proposal of the run (level 0/deeper), I/K production proposal of the run (level 1/deeper).
CREATE TABLE ZZDISPSCA (
  codditt TEXT, instid INTEGER, ttd_progr INTEGER,
  ttd_codart TEXT, ttd_codmaga INTEGER, ttd_datcons TEXT,
  ttd_tipork TEXT, ttd_anno INTEGER, ttd_serie TEXT, ttd_numord INTEGER, ttd_riga INTEGER,
  ttd_progrol INTEGER, ttd_progrlp INTEGER, ttd_progrpv INTEGER, ttd_lotto INTEGER, ttd_commeca INTEGER,
  ttd_unmis TEXT, ttd_ump TEXT, ttd_colli NUMERIC, ttd_quant NUMERIC,     -- signed qty in ttd_unmis / ttd_ump
  ttd_subcommeca TEXT, ttd_codclie INTEGER, ttd_progrfs INTEGER, ttd_progrfs2 INTEGER,
  ttd_tipo TEXT, ttd_descr TEXT, ttd_note TEXT,
  ttd_misura1 NUMERIC, ttd_misura2 NUMERIC, ttd_misura3 NUMERIC,
  ttd_datordmax TEXT,                                -- arg 30 (date handed over as text; NULL = none)
  ttd_commecaord INTEGER, ttd_riserva INTEGER, ttd_conto INTEGER, ttd_taskid INTEGER,
  ttd_faseterz INTEGER, ttd_tctaglia TEXT, ttd_tcindtagl INTEGER,
  ttd_quantass NUMERIC DEFAULT 0,                    -- quantity already assigned
  ttd_polriord TEXT, ttd_scomin NUMERIC, ttd_scomax NUMERIC, ttd_minord NUMERIC   -- AddPolRiordDispsca
);

-- Assignment of availability to demand: InsertZZAssDisp args 2-33 in order.
CREATE TABLE ZZASSDISP (
  codditt TEXT, tta_progr INTEGER,
  instid INTEGER,                                    -- arg 2 (the entity's lFaCommessaTask)
  tta_codart TEXT, tta_codmaga INTEGER, tta_commeca INTEGER, tta_fase INTEGER, tta_quant NUMERIC,
  tta_fatipork TEXT, tta_faanno INTEGER, tta_faserie TEXT, tta_fanumord INTEGER, tta_fariga INTEGER,
  tta_faprogrlp INTEGER, tta_faprogrpv INTEGER, tta_faprogrol INTEGER, tta_fatprogrol INTEGER, tta_fadatcons TEXT,
  tta_dstipork TEXT, tta_dsanno INTEGER, tta_dsserie TEXT, tta_dsnumord INTEGER, tta_dsriga INTEGER,
  tta_dsprogrol INTEGER, tta_dstprogrol INTEGER, tta_dsdatcons TEXT,
  tta_fataskid INTEGER, tta_flag1 TEXT, tta_flag2 TEXT,   -- args 27-28, always 'N'
  tta_commecaord INTEGER,
  tta_tiporiga INTEGER,                              -- 3 demand (FA) row, 0 supply (DS) row, 1 assignment (both sides)
  tta_faimpl TEXT, tta_tctaglia TEXT, tta_tcindtagl INTEGER
);

-- Action suggestions: InsertZZSuggaz args 2-22 in order (prefix tts_ from the code).
CREATE TABLE ZZSUGGAZ (
  codditt TEXT, tts_progr INTEGER,
  tts_codart TEXT, tts_ump TEXT, tts_quantdoc NUMERIC, tts_quant NUMERIC,   -- document qty, suggested qty
  tts_datcons TEXT, tts_datsug TEXT, tts_codmaga INTEGER, tts_commeca INTEGER, tts_subcommeca TEXT,
  tts_tiposug TEXT,                                  -- AO anticipate, PO postpone, CO cancel
  tts_descr TEXT, tts_tipork TEXT, tts_anno INTEGER, tts_serie TEXT, tts_numord INTEGER, tts_riga INTEGER,
  tts_progrol INTEGER, tts_tctaglia TEXT, tts_tcindtagl INTEGER, tts_fase INTEGER, tts_minord NUMERIC
);

-- Low-level codes computed by the run (name picked; prefix zln_ from the code).
CREATE TABLE ZZLLC (
  codditt TEXT, zln_codart TEXT, zln_fase INTEGER, zln_llcode INTEGER
);

-- Temporary order proposals of the run: ORDLIST columns plus instid (lIIOrlist).
CREATE TABLE TTORLIST (
  codditt TEXT, instid INTEGER, ol_progr INTEGER, ol_tipork TEXT, ol_stato TEXT DEFAULT ' ',
  ol_flconf TEXT DEFAULT 'N', ol_codstab INTEGER,
  ol_conto INTEGER, ol_codart TEXT, ol_descr TEXT, ol_desint TEXT,
  ol_magaz INTEGER, ol_magaz2 INTEGER, ol_magimp INTEGER, ol_datcons TEXT, ol_datord TEXT, ol_datdoc TEXT,
  ol_unmis TEXT, ol_ump TEXT, ol_colli NUMERIC, ol_quant NUMERIC,
  ol_commeca INTEGER, ol_subcommeca TEXT, ol_codclie INTEGER, ol_progrfs INTEGER, ol_progrpad INTEGER,
  ol_misura1 NUMERIC, ol_misura2 NUMERIC, ol_misura3 NUMERIC, ol_fase INTEGER, ol_pmtaskid INTEGER,
  ol_flragg TEXT, ol_note TEXT, ol_tctaglia TEXT, ol_tcindtagl INTEGER, ol_codlavo INTEGER,
  ol_prezzo NUMERIC, ol_prezvalc NUMERIC, ol_prelist NUMERIC, ol_perqta NUMERIC,
  ol_scont1 NUMERIC, ol_scont2 NUMERIC, ol_scont3 NUMERIC, ol_scont4 NUMERIC, ol_scont5 NUMERIC, ol_scont6 NUMERIC,
  ol_codiva INTEGER, ol_controp INTEGER, ol_concova INTEGER, ol_famprod TEXT,
  ol_valore NUMERIC, ol_valorev NUMERIC, ol_codvalu INTEGER, ol_cambio NUMERIC,
  ol_numecr INTEGER, ol_prznetum TEXT, ol_prznet TEXT
);

-- Temporary per-size quantities of proposals (lIIOrlisttc; one row per size).
CREATE TABLE TTORLISTTC (
  codditt TEXT, instid INTEGER, ol_progr INTEGER, ol_tcindtagl INTEGER, ol_quant NUMERIC
);

-- Temporary phases of production proposals: InsertTTZZAtt args 3-22 (lIIzzatt; prefix za_ picked).
CREATE TABLE TTZZATT (
  codditt TEXT, instid INTEGER,
  za_progr INTEGER, za_fase INTEGER, za_coddb TEXT, za_codlavo INTEGER, za_riserva INTEGER,
  za_tempatt NUMERIC, za_tempese NUMERIC, za_datini TEXT, za_progrsucc INTEGER, za_fasesucc INTEGER,
  za_relazsuc TEXT, za_quant NUMERIC, za_progrolsucc INTEGER, za_datfin TEXT, za_terzista TEXT,
  za_annosucc INTEGER, za_seriesucc TEXT, za_numordsucc INTEGER, za_rigasucc INTEGER, za_note TEXT
);

-- Temporary resources/costs of phases: InsertTTZZAss args 3-14 (lIIzzass; prefix zs_ picked).
CREATE TABLE TTZZASS (
  codditt TEXT, instid INTEGER,
  zs_progr INTEGER, zs_fase INTEGER, zs_codcent INTEGER, zs_valcont NUMERIC, zs_valpaga NUMERIC,
  zs_ccodcontr INTEGER, zs_concova INTEGER, zs_ccodcena INTEGER,
  zs_cmacora NUMERIC DEFAULT 0, zs_pagaora NUMERIC DEFAULT 0, zs_pagaoratt NUMERIC DEFAULT 0, zs_cmacoratt NUMERIC DEFAULT 0
);

-- Article filter / low-level-code list of the run: InsertTTStlocs args 3-5 (lIITTstlocs; prefix tl_ picked).
CREATE TABLE TTSTLOCS (
  codditt TEXT, instid INTEGER, tl_codart TEXT, tl_llcode INTEGER, tl_fase INTEGER,
  tl_livello INTEGER                                 -- filter round that added the row (CreazioneFiltroArticoli1)
);

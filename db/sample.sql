-- mileRio sample data: one clinic (샘플내과의원); load after schema.sql.
SET NAMES utf8mb4;
USE cs2002;

-- workstation settings
REPLACE INTO wssetup (ws_key, ws_value) VALUES
  ('MedihomeUsePC', 'Y'), ('MedihomePCgubun', '0'), ('Setup61', 'Y'), ('Setup99', 'NNY'),
  ('Setup219', 'SMS1,01,MHKEY'), ('Setup220', '127.0.0.1,1433'), ('Setup221', 'SMSAGENT'), ('Setup222', 'smsid,smspw'),
  ('Setup237', '1'), ('MisDir', 'mis'), ('JinryoDir', 'jinryo'), ('NhisUrl', 'http://127.0.0.1:18090/');

-- business unit 01
REPLACE INTO saup (sa_no, sa_saupno, sa_daepyo, sa_sangho, sa_yoyangno, sa_telno, sa_faxno, sa_emailaddr, sa_ksetup11) VALUES
  ('01', '1234567890', '김원장', '샘플내과의원', '12345678', '02-123-4567', '02-123-4568', 'clinic@example.com', 'N');

-- Medihome gateway settings
REPLACE INTO baselist (bl_gubun, bl_code, bl_myung, bl_etc1, bl_etc2, bl_etc3, bl_etc4, bl_etc5) VALUES
  ('실손보험청구', 'CInsurance', 'Medihome/1', '', '.\\/127.0.0.1', '18080/18001/20101', '', '');

-- departments and doctors
REPLACE INTO kt (kt_code, kt_myung) VALUES ('1601', '내과'), ('1605', '정형외과');
REPLACE INTO doctor (doctor_code, doctor_kwamok, doctor_name, doctor_myung, doctor_meonheo, doctor_saup, doctor_ymd, doctor_jungji, doctor_etc3, doctor_etc15) VALUES
  ('01', '01', '이내과', '내과', '10001', '01', '20200101', '', '0', ''),
  ('02', '05', '박정형', '정형외과', '10002', '01', '20200101', '', '0', '');

-- department 02 closed all day today
REPLACE INTO jinryoclose (jc_code, jc_ymd, jc_timegubun) VALUES ('02', DATE_FORMAT(NOW(), '%Y%m%d'), '당일');

-- patients, each with one insurance row
REPLACE INTO wj (wj_auto, wj_chart, wj_suname, wj_jumin, wj_hptel) VALUES
  (1, '00000001', '홍길동', HEX(AES_ENCRYPT('8001011234567', 'AES_KEY_PLACEHOLDER')), '010-1111-2222'),
  (2, '00000002', '김영희', HEX(AES_ENCRYPT('9203152234567', 'AES_KEY_PLACEHOLDER')), '010-3333-4444'),
  (3, '00000003', '박철수', HEX(AES_ENCRYPT('5505051234567', 'AES_KEY_PLACEHOLDER')), '010-5555-6666'),
  (4, '00000004', '최민수', HEX(AES_ENCRYPT('6107071234567', 'AES_KEY_PLACEHOLDER')), '010-7777-8888');
REPLACE INTO bh (bh_auto, bh_wjauto, bh_chart, bh_chymd, bh_yuhyung, bh_kwange, bh_piboname, bh_pibojumin, bh_jongbl, bh_username, bh_enctype)
  SELECT wj_auto, wj_auto, wj_chart, '20200101', IF(wj_chart = '00000003', '05', '04'), '05', wj_suname, wj_jumin,
         IF(wj_chart = '00000003', '1', ''), 'sample', '1' FROM wj;

-- admissions: 00000003 in hospital now, 00000004 discharged
REPLACE INTO it (it_auto, it_saup, it_chart, it_ibymd, it_gubun, it_teymd, it_gongsang) VALUES
  (1, '01', '00000003', '20261201', '1', '', ''),
  (2, '01', '00000004', '20261101', '2', '20261120', '');

-- today's reservation
REPLACE INTO yk (yk_auto, yk_chart, yk_ykymd, yk_yktime, yk_jinchal, yk_dc, yk_check) VALUES
  (1, '00000001', DATE_FORMAT(NOW(), '%Y%m%d'), '1000', '01', '0', '0');

-- outpatient visits awaiting payment
REPLACE INTO sd (sd_ymd, sd_time, sd_chart, sd_jinchal, sd_suname, sd_weibgu, sd_sunapkumak, sd_boninkumak, sd_chongkumak, sd_chungkumak, sd_bigupkumak, sd_sunapchk) VALUES
  ('20261110', '0930', '00000001', '01', '홍길동', '2', 12000, 12000, 40000, 28000, 0, '0'),
  ('20261205', '1100', '00000001', '02', '홍길동', '2', 35000, 30000, 100000, 70000, 5000, '0');

-- receipts of 2026
CREATE TABLE IF NOT EXISTS sn2026 LIKE cstmpl.sn;
CREATE TABLE IF NOT EXISTS st2026 LIKE cstmpl.st;
CREATE TABLE IF NOT EXISTS sl2026 LIKE cstmpl.sl;
REPLACE INTO sn2026 (sn_auto, sn_saup, sn_weibgu, sn_chart, sn_suname, sn_yuhyung, sn_jinchal, sn_jongbl, sn_number, sn_ymd, sn_time, sn_jymd, sn_fymd, sn_lymd,
  sn_sunapgu, sn_magamgu, sn_chongkumak, sn_chungkumak, sn_boninkumak, sn_cash, sn_card, sn_user, sn_comname) VALUES
  (1, '01', '2', '00000001', '홍길동', '04', '01', '', 1, '20260315', '1020', '20260315', '20260315', '20260315', '1', '0', 45000, 31500, 13500, 0, 13500, 'z', 'PC01'),
  (2, '01', '2', '00000001', '홍길동', '04', '02', '', 2, '20260820', '1440', '20260820', '20260820', '20260820', '1', '0', 60000, 42000, 18000, 18000, 0, 'z', 'PC01');
REPLACE INTO st2026 (st_auto, st_snauto, st_gjin, st_gjinchung, st_glab, st_glabchung, st_gxray, st_gxraychung, st_gchong, st_gchongchung) VALUES
  (1, 1, 5100, 11900, 8400, 19600, 0, 0, 13500, 31500),
  (2, 2, 5100, 11900, 0, 0, 12900, 30100, 18000, 42000);
REPLACE INTO sl2026 (sl_auto, sl_snauto, sl_seq, sl_yscode, sl_ycode, sl_ysmyung, sl_yakgu, sl_hcode, sl_mcode, sl_gu, sl_ilto, sl_haesu, sl_chongto,
  sl_danga, sl_kumak, sl_bonkumak, sl_chungkumak, sl_fymd, sl_lymd, sl_ohcode, sl_omcode) VALUES
  (1, 1, 1, 'AA254', 'AA254', '재진진찰료', '1', '01', '01', '1', 1, 1, 1, 17000, 17000, 5100, 11900, '20260315', '20260315', '01', '01'),
  (2, 1, 2, 'B1010', 'B1010', '일반혈액검사', '1', '09', '01', '1', 1, 1, 1, 28000, 28000, 8400, 19600, '20260315', '20260315', '09', '01'),
  (3, 2, 1, 'AA254', 'AA254', '재진진찰료', '1', '01', '01', '1', 1, 1, 1, 17000, 17000, 5100, 11900, '20260820', '20260820', '01', '01'),
  (4, 2, 2, 'G2101', 'G2101', '흉부 단순촬영', '1', '10', '01', '1', 1, 1, 1, 43000, 43000, 12900, 30100, '20260820', '20260820', '10', '01');

-- treatments of the receipts' visits (March and August 2026) and of December 2026 (jinryo01)
CREATE TABLE IF NOT EXISTS jinryo01.jr202603 LIKE cstmpl.jr;
REPLACE INTO jinryo01.jr202603 (jr_auto, jr_saup, jr_ymd, jr_chart, jr_suname, jr_yuhyung, jr_weibgu, jr_jinchal, jr_birthday, jr_sex, jr_skcode) VALUES
  (1, '01', '20260315', '00000001', '홍길동', '04', '2', '01', '19800101', 'M', 'J00');
CREATE TABLE IF NOT EXISTS jinryo01.jr202608 LIKE cstmpl.jr;
REPLACE INTO jinryo01.jr202608 (jr_auto, jr_saup, jr_ymd, jr_chart, jr_suname, jr_yuhyung, jr_weibgu, jr_gongsang, jr_jinchal, jr_birthday, jr_sex, jr_skcode) VALUES
  (1, '01', '20260820', '00000001', '홍길동', '04', '2', '1', '02', '19800101', 'M', 'S934');
CREATE TABLE IF NOT EXISTS jinryo01.jr202612 LIKE cstmpl.jr;
REPLACE INTO jinryo01.jr202612 (jr_auto, jr_saup, jr_ymd, jr_chart, jr_suname, jr_yuhyung, jr_weibgu, jr_jongbl, jr_gongsang, jr_jinchal, jr_birthday, jr_sex, jr_skcode) VALUES
  (1, '01', '20261205', '00000001', '홍길동', '04', '2', '', '', '02', '19800101', 'M', 'M545'),
  (2, '01', '20261205', '00000001', '홍길동', '04', '2', '', '', '02', '19800101', 'M', 'M2556');

-- certificates
REPLACE INTO cl (cl_auto, cl_saup, cl_form, cl_num, cl_chart, cl_balhang, cl_doctorname, cl_meonheo, cl_dxcd, cl_dxnm, cl_opinion) VALUES
  (1, '01', '01', '2026-0001', '00000001', '20261110', '이내과', '10001', 'J00\rJ01', '급성 비인두염\r급성 부비동염', '상기 질환으로 3일간 안정이 필요함.'),
  (2, '01', '02', '2026-0002', '00000001', '20261205', '박정형', '10002', 'M545\rM2556', '요통\r어깨 관절통', '2주간 물리치료가 필요함.');

-- interim bills: 1 for the inpatient 00000003, 2 for 00000004 discharged on 20261120
REPLACE INTO snbatch (snb_auto, snb_saup, snb_chart, snb_suname, snb_itauto, snb_weibgu, snb_yuhyung, snb_jongbl, snb_jinchal, snb_ymd, snb_ibymd, snb_fymd, snb_lymd,
  snb_ilsu, snb_chongkumak, snb_chungkumak, snb_bonkumak, snb_restkumak, snb_check, snb_dc, snb_index, snb_kind, snb_etc3, snb_sex, snb_age, snb_inuser, snb_indate) VALUES
  (1, '01', '00000003', '박철수', 1, '1', '05', '1', '01', '20261210', '20261201', '20261201', '20261210', 10, 500000, 350000, 150000, 150000, '0', '0', '0', '0', '0', 'M', '71', 'z', '20261210180000'),
  (2, '01', '00000004', '최민수', 2, '1', '04', '', '02', '20261120', '20261101', '20261101', '20261120', 20, 400000, 320000, 80000, 80000, '0', '0', '0', '0', '0', 'M', '65', 'z', '20261120110000');
REPLACE INTO stbatch (stb_auto, stb_snbauto, stb_ilsu, stb_chongkumak, stb_bonkumak, stb_chungkumak,
  stb_gib, stb_gibchung, stb_glab, stb_glabchung, stb_gxray, stb_gxraychung, stb_gchong, stb_gchongchung) VALUES
  (1, 1, 10, 500000, 150000, 350000, 105000, 245000, 45000, 105000, 0, 0, 150000, 350000),
  (2, 2, 20, 400000, 80000, 320000, 60000, 240000, 0, 0, 20000, 80000, 80000, 320000);
REPLACE INTO slbatch (slb_auto, slb_snbauto, slb_seq, slb_saup, slb_yscode, slb_ycode, slb_ysmyung, slb_yakgu, slb_hcode, slb_mcode, slb_gu, slb_ilto, slb_haesu, slb_chongto,
  slb_danga, slb_kumak, slb_bonkumak, slb_chungkumak, slb_fymd, slb_lymd, slb_ohcode, slb_omcode) VALUES
  (1, 1, 1, '01', 'AB220', 'AB220', '입원료(일반병상)', '1', '02', '10', '1', 1, 1, 10, 35000, 350000, 105000, 245000, '20261201', '20261210', '02', '10'),
  (2, 1, 2, '01', 'B1010', 'B1010', '일반혈액검사', '1', '09', '01', '1', 1, 1, 10, 15000, 150000, 45000, 105000, '20261201', '20261210', '09', '01'),
  (3, 2, 1, '01', 'AB220', 'AB220', '입원료(일반병상)', '1', '02', '10', '1', 1, 1, 20, 15000, 300000, 60000, 240000, '20261101', '20261120', '02', '10'),
  (4, 2, 2, '01', 'G2101', 'G2101', '흉부 단순촬영', '1', '10', '01', '1', 1, 1, 4, 25000, 100000, 20000, 80000, '20261101', '20261120', '10', '01');

-- deposits of 00000003
REPLACE INTO snbatchmoney (snbm_auto, snbm_section, snbm_kind, snbm_itauto, snbm_chart, snbm_seq, snbm_ymd, snbm_check, snbm_depositkumak, snbm_depositrest,
  snbm_name, snbm_dc, snbm_inuser, snbm_indate) VALUES
  (1, '0', '1', 1, '00000003', 1, '20261202', '0', 50000, 50000, '박철수', '0', 'z', '20261202093000'),
  (2, '0', '1', 1, '00000003', 2, '20261205', '0', 30000, 30000, '박철수', '0', 'z', '20261205100000');

-- today's Medihome URL to send
REPLACE INTO MedihomeURL (mdh_auto, mdh_yoyangkiho, mdh_chart, mdh_ymd, mdh_send) VALUES
  (1, '12345678', '00000001', DATE_FORMAT(NOW(), '%Y%m%d'), '0');

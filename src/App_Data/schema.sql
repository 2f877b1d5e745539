-- The service's database (MariaDB): the tables and columns that Service.asmx.vb's SQL names.
CREATE DATABASE IF NOT EXISTS brinotia DEFAULT CHARACTER SET gb2312;
CREATE USER IF NOT EXISTS 'brinotia'@'localhost' IDENTIFIED BY 'brinotia';
GRANT ALL PRIVILEGES ON brinotia.* TO 'brinotia'@'localhost';
USE brinotia;

-- users' rights and roles
CREATE TABLE IF NOT EXISTS brinotia_udrrrelation (usnbr varchar(20), rtnbr varchar(20), rlnbr varchar(20));
CREATE TABLE IF NOT EXISTS brinotia_right (rtrfnbr varchar(20) PRIMARY KEY, rtpnbr varchar(20));
CREATE TABLE IF NOT EXISTS brinotia_role (rlrfnbr varchar(20) PRIMARY KEY, rlpnbr varchar(20));

-- the print queue
CREATE TABLE IF NOT EXISTS brinotia_dayinduilie (ddrfnbr varchar(20) PRIMARY KEY, ddtype varchar(20), ddperson varchar(50),
  ddzhangdanid varchar(30), dddesc text, ddtime datetime, ddprintname varchar(50), ddprnbr varchar(20), ddxnbr varchar(20), ddto varchar(50));

-- orders and their dishes
CREATE TABLE IF NOT EXISTS brinotia_dingdan (udrfnbr varchar(30) PRIMARY KEY, udtwh varchar(20), udthtainum varchar(20), udflag varchar(10),
  udczflag varchar(10), udwaiter varchar(50), udnumber int, uddesc varchar(200), udysjine decimal(12,2), udzhjine decimal(12,2),
  udzkl decimal(6,2), udday datetime, uddcczy varchar(50));
CREATE TABLE IF NOT EXISTS brinotia_detail (derfnbr varchar(40) PRIMARY KEY, deudnbr varchar(30), despnbr varchar(20), despname varchar(100),
  dekouwei varchar(100), dezuofa varchar(100), dejiajia decimal(12,2), demany decimal(10,2), deprice decimal(12,2), dejine decimal(12,2),
  deunit varchar(20), dechuda varchar(10), dezhjine decimal(12,2), deqcflag varchar(10), dezkl decimal(6,2), decdflag varchar(10),
  deczyid varchar(20), deczyname varchar(50), depdahcflag varchar(10), dezsnbr varchar(20), demany2 decimal(10,2), deunit2 varchar(20),
  deutnbr varchar(20), dehcnum int, dedcjnum varchar(40), dedytime datetime);

-- dishes and set menus
CREATE TABLE IF NOT EXISTS brinotia_sp (sprfnbr varchar(20) PRIMARY KEY, spname_cn varchar(100), spunit varchar(20), spprice decimal(12,2),
  spusnbr varchar(20), spkjflag varchar(10));
CREATE TABLE IF NOT EXISTS brinotia_tcmx (tcrfnbr varchar(20) PRIMARY KEY, tcspnbr varchar(20), tcmxnbr varchar(20), tcmany decimal(10,2));

-- ticket rules
CREATE TABLE IF NOT EXISTS brinotia_dfcrelation (dfcdjname varchar(20) PRIMARY KEY, dfcbddy varchar(10), dfcchuda varchar(10), dfcccbda varchar(10));

-- areas, tables, kitchens, counters and their links
CREATE TABLE IF NOT EXISTS brinotia_sy (syrfnbr varchar(20) PRIMARY KEY, syname varchar(50), syprnbr varchar(20));
CREATE TABLE IF NOT EXISTS brinotia_th (thrfnbr varchar(20) PRIMARY KEY, thsynbr varchar(20), thtaiweiflag varchar(10));
CREATE TABLE IF NOT EXISTS brinotia_fkf (fkrfnbr varchar(20) PRIMARY KEY, fkname varchar(50), fkprnbr varchar(20));
CREATE TABLE IF NOT EXISTS brinotia_sfrelation (sfusnbr varchar(20), sffknbr varchar(20));
CREATE TABLE IF NOT EXISTS brinotia_syfrelation (syfsynbr varchar(20), syffknbr varchar(20));
CREATE TABLE IF NOT EXISTS brinotia_ccb (ccbrfnbr varchar(20) PRIMARY KEY, ccbname varchar(50), ccbprnbr varchar(20), ccbprname varchar(50));
CREATE TABLE IF NOT EXISTS brinotia_ckrelation (ckfknbr varchar(20), ckccbnbr varchar(20));

-- the PDA licence and the registered PDAs
CREATE TABLE IF NOT EXISTS brinotia_pdasq (sqflag varchar(10), sqmaxnum int);
CREATE TABLE IF NOT EXISTS brinotia_pda (pdrfnbr varchar(20) PRIMARY KEY);
INSERT INTO brinotia_pdasq (sqflag, sqmaxnum) SELECT '否', 0 FROM DUAL WHERE NOT EXISTS (SELECT * FROM brinotia_pdasq);

-- dishes printed on their own
CREATE TABLE IF NOT EXISTS brinotia_cxspgl (ucusnbr varchar(20), uccxnbr varchar(20));
CREATE TABLE IF NOT EXISTS brinotia_screlation (scdenbr varchar(40), sccxnbr varchar(20));

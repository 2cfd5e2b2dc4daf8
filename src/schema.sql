-- The tables and columns that the program's queries use.
create table glmast (brancode int, vochtype varchar(10), vochno varchar(20), vochdate date,
  fmbrancode int, tobrancode int, acctcode varchar(20), corrcode varchar(20), amount numeric(18,2),
  prtyname varchar(100), refno varchar(50), pctrcode varchar(20), invno varchar(50), remarks varchar(200),
  cartcode varchar(20), cartamnt numeric(18,2), cashcode varchar(20), collcash numeric(18,2),
  cheqcode varchar(20), collcheq numeric(18,2), cardcd varchar(20), collcard numeric(18,2), iscancel int);
create table gltran (brancode int, vochtype varchar(10), vochno varchar(20), acctcode varchar(20),
  amount numeric(18,2), drcrsign int, iscancel int);
create table gltranlink (brancode int, vochtype varchar(10), vochno varchar(20), vochdate date, tranno int,
  dracctcode varchar(20), cracctcode varchar(20), dramount numeric(18,2), cramount numeric(18,2),
  drremarks varchar(200), crremarks varchar(200), drremarksm varchar(200), crremarksm varchar(200),
  refno varchar(50), pctrcode varchar(20), iscancel int);
create table ictran (brancode int, vochtype varchar(10), vochno varchar(20), vochdate date, tranno int,
  itemcode varchar(20), trantype varchar(20), amount numeric(18,2), netamnt numeric(18,2),
  invdisca numeric(18,2), costamnt numeric(18,2), iscancel int);
create table ictranaccts (brancode int, vochtype varchar(10), vochno varchar(20), vochdate date, tranno int,
  acctcode varchar(20), trantype varchar(20), amount numeric(18,2), iscancel int);
create table icitems (itemcode varchar(20), itemdesc varchar(100), ctrlcode varchar(20));
create table icitemctrl (ctrlcode varchar(20), ctrldesc varchar(100), purccode varchar(20),
  salecode varchar(20), conscode varchar(20));
create table icitemgroup (itemgroup varchar(50));
create table icitemType (itemType varchar(50));
create table glprojects (projdesc varchar(100), iscancel int);
create table glaccts (brancode int, acctcode varchar(20), acctdesc varchar(100), accttype varchar(50),
  ctrldetl int, iscancel int);
create table glacctgroup (acctgroup varchar(50));
create table glAcctType (AcctType varchar(50));
create table adbranches (brandesc varchar(100));
create table HRTran (brancode int, vochtype varchar(10), vochno varchar(20), vochdate date,
  empcode varchar(20), corrcode varchar(20), advamnt numeric(18,2), loanamnt numeric(18,2),
  netpay numeric(18,2), remarks varchar(200), bremarks varchar(200), cheqno varchar(50), iscancel int);

-- Host tables that the plug-in's SQL reads, made by the host stand-in where missing.
-- Amounts are float (REAL affinity), codes and names nvarchar, dates datetime; numbers default
-- to 0 and texts to '', as a row that the host makes.
create table if not exists SAFOptions (UserID integer, Section nvarchar, Name nvarchar, Value nvarchar);
create table if not exists SAFProcedures (Name nvarchar primary key, Body text);

create table if not exists GRCompany (ID integer primary key, RegNo nvarchar default '', Name nvarchar default '', Country nvarchar default '');
create table if not exists EREmployee (ID integer primary key, IdentityCode nvarchar default '', FirstName nvarchar default '', SurName nvarchar default '');
create table if not exists WRPerson (ID integer primary key, IDEREmployee integer, CountryCode nvarchar default '', WorkLoad float default 0, ResidencePermitCntr nvarchar default '');
create table if not exists WRIncome (ID integer primary key, Code nvarchar default '');
create table if not exists WROECD (ID integer primary key, Code nvarchar default '');

create table if not exists WPTSD_15 (ID integer primary key, DocDate datetime,
  c110_Tm float default 0, c114_TmEj float default 0, c115_Sm float default 0, c116_Tk float default 0, c117_Kp float default 0);

create table if not exists WPTaxRetINF1_09 (ID integer primary key, YearNum integer, MonthNum integer, c13075_KpTmKokku float default 0);
create table if not exists WPTaxRetINF1Row_09 (ID integer primary key, IDWPTaxRetINF1_09 integer, IDGRCompany integer, IDWRPerson integer,
  c13010_ValisRegkood nvarchar default '', V3 nvarchar default '', c13040_ValisAadress nvarchar default '', V7 nvarchar default '', V8 float default 0, V9 float default 0,
  c13072_MvtSumma float default 0, c13073_TmMaar float default 0, c13074_KpTmSumma float default 0);

create table if not exists WPTSDL1_15 (ID integer primary key, IDWPTSD_15 integer, IDWRPerson integer, IDWRIncome integer,
  c1000 nvarchar default '', c1010 nvarchar default '', c1020 nvarchar default '', c1030_Summa float default 0, c1040 float default 0, c1050 nvarchar default '',
  c1060_Smvm float default 0, c1070_TvpVah float default 0, c1080_KuumVah float default 0, c1090_KuumSuur float default 0, c1100_Sm float default 0, c1110_Kp float default 0,
  c1120_Tkvm float default 0, c1130_Tk float default 0, c1140_Ttk float default 0, c1160_610 float default 0, c1160_620 float default 0, c1160_630 float default 0, c1160_640 float default 0, c1170_Tm float default 0);
create table if not exists WPTSDL1B_15 (ID integer primary key, IDWPTSD_15 integer, IDWRPerson integer, IDWRIncome integer,
  c1300_Kood nvarchar default '', c1310_Nimi nvarchar default '', c1320_ValiKood nvarchar default '', c1330_Summa float default 0, c1340_Aasta integer default 0, c1350_Kuu integer default 0, c1360_Pohjus nvarchar default '',
  c1370_Smvm float default 0, c1380_SmvmVah float default 0, c1390_SmvmSuur float default 0, c1400_SmvmSk float default 0, c1410_Sm float default 0, c1420_Kp float default 0, c1430_Tkvm float default 0, c1440_Tk float default 0, c1450_Ttk float default 0,
  c1470_610 float default 0, c1470_620 float default 0, c1470_630 float default 0, c1470_640 float default 0, c1480_Tm float default 0, pohjusSelgitus nvarchar default '');
create table if not exists WPTSDL2_15 (ID integer primary key, IDWPTSD_15 integer, IDWRPerson integer, IDWROECD integer,
  c2000 nvarchar default '', c2010 nvarchar default '', c2020 nvarchar default '', c2030 nvarchar default '', c2040_Summa float default 0, c2050 float default 0, c2060 nvarchar default '',
  c2070_Smvm float default 0, c2080_TvpVah float default 0, c2090_KuumVah float default 0, c2100_KuumSuur float default 0, c2110_Sm float default 0, c2120_Tkvm float default 0,
  c2130_Tk float default 0, c2140_Ttk float default 0, c2150_Tmvm float default 0, c2160_TmMaar float default 0, c2170_Tm float default 0);
create table if not exists WPTSDL2B_15 (ID integer primary key, IDWPTSD_15 integer, IDWRPerson integer, IDWROECD integer,
  c2300_Kood nvarchar default '', c2310_Nimi nvarchar default '', c2320_ValiKood nvarchar default '', c2330_Summa float default 0, c2340_Aasta integer default 0, c2350_Kuu integer default 0, c2360_Pohjus nvarchar default '',
  c2370_Smvm float default 0, c2380_SmvmVah float default 0, c2390_SmvmSuur float default 0, c2400_SmvmSk float default 0, c2410_Sm float default 0, c2420_Tkvm float default 0, c2430_Tk float default 0, c2440_Ttk float default 0,
  c2450_Tmvm float default 0, c2460_TmMaar float default 0, c2470_Tm float default 0, pohjusSelgitus nvarchar default '');

create table if not exists WRTSD_15 (ID integer primary key, YearNum integer, MonthNum integer);
create table if not exists WRTSDL2_2 (ID integer primary key, IDWRTSD_15 integer, c2700_Kood nvarchar default '', c2710_Nimi nvarchar default '', c2720_RiikKood nvarchar default '',
  c2730_FvKood nvarchar default '', c2740_FvNimi nvarchar default '', c2750_FvRiikKood nvarchar default '', c2760_ValiKood nvarchar default '', c2770_Summa float default 0, c2780_Osalus float default 0);
create table if not exists WRTSDL3_4 (ID integer primary key, IDWRTSD_15 integer, IDGRCompany integer, Type nvarchar default '',
  c3x10_Vara float default 0, c3x30_TmM float default 0, c3x50_MvTuluV float default 0, c3x71_Aasta integer default 0, c3x72_Div float default 0, c3x73_ShMmDiv float default 0,
  c3x90_KredasEelmAastaAvans float default 0, c3x91_KredasSeeAastaAvans float default 0);
create table if not exists WRTSDL7_400_15 (ID integer primary key, IDWRTSD_15 integer, IDGRCompany integer,
  c7410_AyhSmYleVm float default 0, c7420_PtkSmYleVm float default 0, c7430_AyhVrTasutudTm float default 0, c7440_PtkVrTasutudTm float default 0, c7450_AyhVmt float default 0, c7460_PtkVmt float default 0,
  c7470_Aasta integer default 0, c7471_Div float default 0, c7472_ShMmDiv float default 0, c7480_MmDiv float default 0, c7490_KredasEelmAastaAvans float default 0, c7491_KredasSeeAastaAvans float default 0);
create table if not exists WRTSDL7_500_15 (ID integer primary key, IDWRTSD_15 integer, IDGRCompany integer,
  c7510_AyhSm float default 0, c7520_PtkSm float default 0, c7530_AyhVrTasutudTm float default 0, c7540_PtkVrTasutudTm float default 0, c7550_AyhVmt float default 0, c7560_PtkVmt float default 0,
  c7570_Aasta integer default 0, c7571_Div float default 0, c7572_ShMmDiv float default 0, c7580_MmDiv float default 0, c7590_KredasEelmAastaAvans float default 0, c7591_KredasSeeAastaAvans float default 0);

create table if not exists WPTSDL3_15 (ID integer primary key, IDWPTSD_15 integer,
  c3000_VKasum float default 0, c3010_Mv float default 0, c3020_RiikKood nvarchar default '', c3200_VKokku float default 0, c3210_MKokku float default 0, c3220_VAlgjaak float default 0, c3230_VabaV float default 0,
  c3240_MAlgjaak float default 0, c3250_VabaM float default 0, c3260_MvKasumV float default 0, c3270_MKasum float default 0, c3272_KasumMadal float default 0, c3273_KasumTava float default 0, c3280_Tm float default 0,
  c3290_MaTmM float default 0, c3300_TmEj float default 0, c3310_VJaak float default 0, c3320_MJaak float default 0, c3333_ToodudVara float default 0, c3350_Tm float default 0, c3405_YVKokku float default 0,
  c3505_YMKokku float default 0, c3605_YVmKokku float default 0, c3810_AntudLaen float default 0, c3815_AyTulu float default 0, c3820_TmKe float default 0,
  c3900_Kasum float default 0, c3910_MvKasum float default 0, c3920_Kahjum float default 0, c3930_AvansTmKasum float default 0, c3940_AvansTm float default 0, c3965_EelmAastaTmVahendus float default 0);
create table if not exists WPTSDL3_2_15 (ID integer primary key, IDWPTSDL3_15 integer, IDGRCompany integer, IDWRIncome integer,
  c3040_KoodR nvarchar default '', c3070_Kpv datetime, c3090_DSo float default 0, c3100_OvSo float default 0, c3110_VM float default 0, c3120_Tulu float default 0, c3130_KpTm float default 0,
  c3140_KinnitusTun nvarchar default '', c3150_TmMm float default 0, c3160_Vs float default 0, c3170_Nt float default 0);
create table if not exists WPTSDL4_15 (ID integer primary key, IDWPTSD_15 integer,
  c4000_ElKulu float default 0, c4010_KiKulu float default 0, c4020_LaKulu float default 0, c4030_Is float default 0, c4040_Ts float default 0, c4050_Mv float default 0, c4060_SoLaen float default 0,
  c4061_TuruIntr float default 0, c4062_LaenIntr float default 0, c4070_AllaTh float default 0, c4071_Th float default 0, c4072_Rh float default 0, c4080_OoTulu float default 0, c4081_OoTh float default 0,
  c4082_ORh float default 0, c4083_Op float default 0, c4090_YleTh float default 0, c4091_Rh float default 0, c4092_Th float default 0, c4100_LoobuRn float default 0, c4110_KoKulu float default 0,
  c4120_TeKulu float default 0, c4130_MEs float default 0, c4140_EsSumma float default 0, c4150_EiTm float default 0, c4160_EiSm float default 0, c4170_TmEj float default 0, c4180_Sm float default 0, c4181_SmEs float default 0);
create table if not exists WPTSDL5_15 (ID integer primary key, IDWPTSD_15 integer,
  c5000_Ki float default 0, c5010_IKiKuu integer default 0, c5020_IKiAasta integer default 0, c5030_IIsmv float default 0, c5040_IKasSumma float default 0, c5050_10Prots float default 0, c5060_IMs float default 0,
  c5070_ITm float default 0, c5080_ITasTm float default 0, c5090_ITagTm float default 0, c5100_KyKuluKuu integer default 0, c5110_KyKuluAasta integer default 0, c5120_KyIsmv float default 0,
  c5130_KyTm float default 0, c5140_KyTasTm float default 0, c5150_KyTagTm float default 0, c5160_TasTmEj float default 0, c5170_TagTmEj float default 0, c5180_MaKi float default 0, c5190_TmEj float default 0);
create table if not exists WPTSDL6_15 (ID integer primary key, IDWPTSD_15 integer,
  c6000_TVahe float default 0, c6010_Trsr float default 0, c6011_ETrsr float default 0, c6020_Intr float default 0, c6021_EIntr float default 0, c6030_Kvara float default 0, c6040_Kkt float default 0,
  c6041_EKkt float default 0, c6050_Pistis float default 0, c6060_Lm float default 0, c6070_PdokVm float default 0, c6080_KvmMuu float default 0, c6090_Vpk float default 0, c6100_Osk float default 0,
  c6110_Kahj float default 0, c6120_Laen float default 0, c6130_KrKah float default 0, c6140_MsVhnd float default 0, c6150_SumKokku float default 0, c6160_Tasutav float default 0, c6170_Tagast float default 0);
create table if not exists WPTSDL6_140_15 (ID integer primary key, IDWPTSDL6_15 integer, c6141_Kuu integer default 0, c6142_Aasta integer default 0, c6143_Summa float default 0);
create table if not exists WPTSDL6_200_15 (ID integer primary key, IDWPTSDL6_15 integer, IDGRCompany integer, c6230_MSumma float default 0);
create table if not exists WPTSDL7_15 (ID integer primary key, IDWPTSD_15 integer,
  c7008_DivKokku float default 0, c7009_DivMadal float default 0, c7010_VmMaksust float default 0, c7012_VmKeSumma float default 0, c7014_Lahkumismaks float default 0, c7016_Cfc float default 0,
  c7020_OmakapSmEnne2015 float default 0, c7030_OmakapSm float default 0, c7040_OmakapSmKokku float default 0, c7050_OmakapSmKorrig float default 0, c7060_OmakapVm float default 0,
  c7070_OmakapValjamaksmata float default 0, c7080_VmYleSmMaksust float default 0, c7160_VrTasutudTm float default 0, c7170_VrTasutudTmKorrig float default 0, c7180_VrVahendus float default 0,
  c7190_VrVmTmKasutamata float default 0, c7200_TasutavTm float default 0, c7217_DivOmakapTm float default 0, c7218_TmVrVahendus float default 0, c7219_TmKredasVahendus float default 0,
  c7290_MvVm float default 0, c7300_MvVmKorrig float default 0, c7301_MvMmDivAlgus float default 0, c7302_MvMmDivYa float default 0, c7310_MvVmDiv float default 0, c7311_MvVmMmDiv float default 0,
  c7320_MvVmOmakap float default 0, c7330_MvVmKasutamata float default 0, c7331_MvMmDivKasutamata float default 0,
  c7600_Kasum float default 0, c7610_Tulu float default 0, c7620_Kahjum float default 0, c7630_AvansTmKasum float default 0, c7640_AvansTm float default 0, c7660_EelmAastaTmVahendus float default 0);
create table if not exists WPTSDL7_100_15 (ID integer primary key, IDWPTSDL7_15 integer, IDGRCompany integer, IDWROECD integer,
  c7120_Kpv datetime, c7130_VrSumma float default 0, c7140_VrTasutudTm float default 0, c7150_KohustVahendSumma float default 0);
create table if not exists WPTSDL7_200_15 (ID integer primary key, IDWPTSDL7_15 integer, IDGRCompany integer, IDWROECD integer,
  c7211_TagastatudLaen float default 0, c7212_LaenuSumma float default 0, c7213_LaenuKuu integer default 0, c7214_LaenuAasta integer default 0, c7215_TagCfc float default 0, c7216_TagLahkumismaks float default 0,
  c7220_Kpv datetime, c7230_OsalusDiv float default 0, c7240_OsalusOmakap float default 0, c7250_Summa float default 0, c7260_VrTasutudTm float default 0, c7270_VrMaksustKasum float default 0, c7280_Mvt float default 0);

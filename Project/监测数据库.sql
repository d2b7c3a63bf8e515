-- Schema of the outer database "监测数据库" (SQL Server in the original, SQLite here), read back
-- from the SQL the parts give: SQLCommand.CommandText, Functions.Execute("Data"/"Query"/"Command", …)
-- (005 ADATA / AQUERY / ACOMMAND, all ConnectionName = "监测数据库"), Table.Fill(…, "监测数据库"),
-- DataTable.LoadFilter on grids bound to these tables, SQLGroupTableBuilder / SQLCrossTableBuilder
-- on "YS_广告数据", and the strings built with "select/insert into/update/delete from …".
-- Only the tables and columns that code uses. 014_part (tools program) is not counted except where
-- noted.
--
-- Notes for the SQL layer:
-- * The code spells names in several cases (YS_广告数据 / ys_广告数据 / Ys_广告数据, User_管理 /
--   user_管理 / [user_管理]); SQLite matches ASCII letters of identifiers case-insensitively, so one
--   table each is enough. user_管理 is spelled exactly so (tests look it up in sqlite_master).
-- * Every table has the host's row key _Identify (the code uses [_Identify] on ys_广告数据,
--   user_管理, 采集_区域, 采集_叠次种类, 采集_版块种类, 采集_媒体列表, and the host saves edited grid
--   rows back by it).
-- * Dates: the code compares 日期/起/止/Date with text literals such as '2010-1-1' and '2011-2-28'
--   (login's Rqqx) and with CStr(Date) in the current culture; stored as text in SQLite these
--   compare as text, so the SQL layer (or the seed) must keep one date form.
-- * T-SQL forms that occur: top n, Convert(int,…), CONVERT(varchar,getdate(),120), DATENAME(weekday,…),
--   datepart(year/quarter/month/week,…), Round(x,n), IsNull, "update A set … from A, B where …"
--   (005 ADIEBAN), "with rollup" (026 UserCode.25.vb), '%'+计价周期+'%' string concatenation
--   (026 UserCode.40.vb), "alter table ys_客户资料 add Date smalldatetime" (login, only when Date is
--   missing — it is present here).
-- Types: TEXT, DOUBLE (amounts, sizes, rates), INTEGER (counts, flags, keys), DATETIME (dates), BIT
-- (logical columns the code compares with True/False: read back as Boolean).

-- ============================================================================================
-- Ad data
-- ============================================================================================

-- The ad records. Used by 005 (DieBan, TJ_* statistics builders, KHFX_GL, SQL check), 007
-- (close-data cleanup delete, empty fills), 011_part (column types: "select * from YS_广告数据
-- where 1=2"), 024 (data export, to other sources), 026 (queries, edit/audit, merge, price refresh,
-- cascading updates from the maintenance forms), and the grids bound to it: host table _录入
-- (016_part), 编辑审核主窗口_Table1 (006_part), 查询窗口_Table1 (029_My), 查询窗口_Table4.
-- (014 reads an ys_广告数据 of its own sources "zsj"/"cx".)
-- _Locked: the host's row-lock flag (Row.Locked is set/cleared on 编辑审核主窗口_Table1 rows and the
-- grid filters "[_Locked] = 1" / "[_Locked] = 0 or [_Locked] is null").
-- ID: 0/1 mark (026 Click_4256e7be sets 1, "[ID] = 1", "ID<>1").
CREATE TABLE ys_广告数据 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    日期        DATETIME,
    星期        TEXT,
    版面叠次    TEXT,
    叠次名称    TEXT,
    报型        TEXT,
    版面名称    TEXT,
    版面通称    TEXT,
    是否地区版  TEXT,
    纸质        TEXT,
    版别        TEXT,
    广告类型    TEXT,
    计价版位    TEXT,
    计价周期    TEXT,
    发布形式    TEXT,
    品牌        TEXT,
    一级行业    TEXT,
    二级行业    TEXT,
    三级行业    TEXT,
    广告主      TEXT,
    商品名称    TEXT,
    关联信息    TEXT,
    来源地      TEXT,
    套色        TEXT,
    规格        TEXT,
    高          DOUBLE,
    宽          DOUBLE,
    尺寸        TEXT,
    面积        DOUBLE,
    刊例费用    DOUBLE,
    扣率        DOUBLE,
    价格系数    DOUBLE,
    广告条数    INTEGER,
    推算费用    DOUBLE,
    代理机构    TEXT,
    一级部门    TEXT,
    二级部门    TEXT,
    三级部门    TEXT,
    人员        TEXT,
    主题词      TEXT,
    原稿图片    TEXT,
    备注        TEXT,
    ID          INTEGER,
    _Locked     INTEGER
);

-- The page stack of a day (one row per page). Used by 005 ADIEBAN (update 面积 from 采集_报型,
-- 广告条数 from ys_广告数据, min/max 版别), 024 export, 026 (叠版数据 import from Excel, 交流数据
-- import/export, 查询窗口_Table3 fills, cascading updates, existence check before 叠版数据窗口), 028_part
-- (refill of 查询窗口_Table3); grids bound to it: 主窗口_Table2 (015_part), 叠版数据窗口_Table1,
-- 导入叠版数据_Table1.
CREATE TABLE ys_叠版数据 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    日期        DATETIME,
    版面叠次    TEXT,
    叠次名称    TEXT,
    报型        TEXT,
    版别        TEXT,
    版面通称    TEXT,
    版面名称    TEXT,
    纸质        TEXT,
    是否地区版  TEXT,
    广告条数    INTEGER,
    面积        DOUBLE
);

-- Pages per stack, built by 005 ADIEBAN ("insert into ys_版面数据(媒体名称,区域,日期,版面叠次,叠次名称,
-- 报型,版数,面积) select …", then 叠头版/叠尾版). Used by 005 (ADIEBAN, TJ_DB "CONVERT(int,sum(版数))"),
-- 024 export, 026 (版面查询 join → 查询窗口_Table2, cascading updates, 交流数据 import/export, delete
-- before 叠版数据窗口); grid 叠版数据窗口_Table2 (Compute "sum(版数)").
CREATE TABLE ys_版面数据 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    日期        DATETIME,
    版面叠次    TEXT,
    叠次名称    TEXT,
    报型        TEXT,
    版数        DOUBLE,
    叠头版      TEXT,
    叠尾版      TEXT,
    面积        DOUBLE
);

-- Customers (brands/advertisers, 客户类型 '非代理'; agencies, 客户类型 '代理' with 客户全称).
-- Used by 026 (候选值 品牌/代理 lists, 录入窗口 lookups, 品牌管理 joins, 修改资料, 客户资料, 批量调整,
-- cascading updates, login's Date check) and 020_part (DataRowAdded writes 客户类型 and Date).
-- (014 reads ys_客户资料 of source "zsj".)
CREATE TABLE ys_客户资料 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    客户类型    TEXT,
    品牌        TEXT,
    一级行业    TEXT,
    二级行业    TEXT,
    三级行业    TEXT,
    广告主      TEXT,
    客户全称    TEXT,
    详细地址    TEXT,
    邮政编码    TEXT,
    联系人      TEXT,
    职务        TEXT,
    联系电话    TEXT,
    传真电话    TEXT,
    网站地址    TEXT,
    电子邮件    TEXT,
    Date        DATETIME
);

-- Brand ↔ department link. Used by 026 (品牌管理 joins, 录入窗口 来源地 lookup, 候选值2 关联部门,
-- 批量调整 update/insert, cascading updates, 部门 history update).
CREATE TABLE ys_品牌部门 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    品牌        TEXT,
    一级行业    TEXT,
    二级行业    TEXT,
    来源地      TEXT,
    一级部门    TEXT,
    二级部门    TEXT,
    三级部门    TEXT
);

-- Product names per brand. Used by 016_part (PrepareEdit list), 026 (录入窗口 lookup,
-- 候选值2 "select * from YS_" & YN1, cascading updates).
CREATE TABLE ys_商品名称 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    品牌        TEXT,
    一级行业    TEXT,
    商品名称    TEXT
);

-- Related information per brand. Used by 016_part (PrepareEdit list), 026 (录入窗口 lookup,
-- 候选值2, cascading updates).
CREATE TABLE ys_关联信息 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    品牌        TEXT,
    一级行业    TEXT,
    二级行业    TEXT,
    关联信息    TEXT
);

-- ============================================================================================
-- Collection settings (采集_)
-- ============================================================================================

-- Monitored media. Used by 004_part (媒体名称 list per 区域), 005 (statistics joins on
-- 区域/媒体名称 for 整版面积), 007 (区域 list), 026 (entry start: 媒体代码 → Vars Mdc, 异型加收 → Vars
-- Jgxs; 候选值 媒体名称 list; 占版调整 "报型 as 规格, 整版面积 as 面积"; 报型 update from 候选值2;
-- 价格体系 insert; trees).
CREATE TABLE 采集_媒体列表 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    媒体代码    TEXT,
    异型加收    DOUBLE,
    整版面积    DOUBLE,
    报型        TEXT
);

-- Page format per medium (size and area of one page). Used by 005 ADIEBAN (面积 into
-- ys_叠版数据 / ys_版面数据), 026 (报型 lists, 媒体报型 form, 候选值2 rows — 002_part computes
-- 尺寸/面积 from 高/宽 there).
CREATE TABLE 采集_报型 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    报型        TEXT,
    高          DOUBLE,
    宽          DOUBLE,
    尺寸        TEXT,
    面积        DOUBLE
);

-- Page-format names. Used by 026 (候选值 报型 list, 媒体报型 form).
CREATE TABLE 采集_报型种类 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    报型        TEXT
);

-- Stacks per medium. Used by 026 (候选值 / 选择维护窗口 / 录入窗口 版面叠次 lists, cascading updates).
CREATE TABLE 采集_叠类 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    版面叠次    TEXT,
    叠次名称    TEXT,
    报型        TEXT
);

-- Page names per medium. Used by 026 (候选值 / 选择维护窗口 / 录入窗口 版面名称 lists, cascading
-- updates).
CREATE TABLE 采集_版类 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    版面名称    TEXT,
    版面通称    TEXT
);

-- Ad types per medium. Used by 026 (entry ComboList, 价格体系管理 tree, 选择维护窗口, 录入窗口,
-- "insert into 采集_广告类型(区域,媒体名称,广告类型) select …", cascading updates).
CREATE TABLE 采集_广告类型 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    广告类型    TEXT
);

-- Priced positions. Used by 016_part (PrepareEdit 计价版位 list), 026 (价格体系管理_Table1 (019_part),
-- 候选值 广告类型/计价版位, 录入窗口, cascading updates).
CREATE TABLE 采集_计价版位 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    价格体系    TEXT,
    广告类型    TEXT,
    计价版位    TEXT
);

-- Ad sizes per medium. Used by 012_My (规格 list and 面积 of 占版调整_Table1), 026 (候选值 /
-- 选择维护窗口 / 录入窗口 规格 lists, average-price calculation "select 规格,尺寸,面积 from …").
CREATE TABLE 采集_规格列表 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    规格        TEXT,
    高          DOUBLE,
    宽          DOUBLE,
    尺寸        TEXT,
    面积        DOUBLE
);

-- Price systems with validity period. Used by 006_part (price lookup by the row's date), 026
-- (entry start "起<='d' and 止>='d'" → Vars Price, 区域/媒体名称 lists, 选择维护窗口,
-- "insert into 采集_价格体系(区域,媒体名称,价格体系,起,止) select …", cascading updates).
CREATE TABLE 采集_价格体系 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    价格体系    TEXT,
    起          DATETIME,
    止          DATETIME
);

-- List prices; the 套色 value (黑白/套红/彩色/豪华) names the price column. Used by 006_part and
-- 016_part (price lookup "… and 适应周期 like '%计价周期%'"), 026 (价格体系管理_Table2 (010_My),
-- 刊例价格_Table1, "insert into 采集_刊例价格(区域,媒体名称,价格体系,广告类型,计价版位,规格,尺寸,适应周期)
-- Values(…)", average-price "sum(黑白)/sum(面积)" joined with 采集_规格列表 — so no 面积 column
-- here, it would make 面积 ambiguous —, price refresh, cascading updates).
CREATE TABLE 采集_刊例价格 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    价格体系    TEXT,
    广告类型    TEXT,
    计价版位    TEXT,
    规格        TEXT,
    尺寸        TEXT,
    黑白        DOUBLE,
    套红        DOUBLE,
    彩色        DOUBLE,
    豪华        DOUBLE,
    适应周期    TEXT
);

-- Discount and picture flag per industry and price system. Used by 016_part (扣率, 图片 = True →
-- 原稿图片 code), 026 (价格体系管理_Table3, "insert into 采集_行业设置(区域,媒体名称,价格体系,一级行业,
-- 二级行业,三级行业,扣率,图片) select …, 0 as 扣率, 0 as 图片 from 采集_行业列表", cascading updates).
CREATE TABLE 采集_行业设置 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    价格体系    TEXT,
    一级行业    TEXT,
    二级行业    TEXT,
    三级行业    TEXT,
    扣率        DOUBLE,
    图片        BIT
);

-- Industry tree. Used by 007 (品牌管理 tree, 查询窗口 lists), 016_part (代码 for 原稿图片), 020_part
-- (二级/三级行业 lists), 026 (候选值 行业类别, 权限列表 tree, 批量调整_Table1, lists, cascading updates).
CREATE TABLE 采集_行业列表 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    一级行业    TEXT,
    二级行业    TEXT,
    三级行业    TEXT,
    代码        INTEGER
);

-- Department tree. Used by 007 (品牌管理 tree), 026 (候选值 部门人员, 权限列表 tree, 批量调整_Table1,
-- 一级部门 list, cascading updates).
CREATE TABLE 采集_部门 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    来源地      TEXT,
    一级部门    TEXT,
    二级部门    TEXT,
    三级部门    TEXT
);

-- Staff per department. Used by 026 (录入窗口 人员 lookup, 候选值2 人员, cascading updates).
CREATE TABLE 采集_部门人员 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    来源地      TEXT,
    一级部门    TEXT,
    二级部门    TEXT,
    三级部门    TEXT,
    人员        TEXT
);

-- Regions. Used by 026 ("Select [_Identify],区域 as 地区或类别 From 采集_区域", 区域 list).
CREATE TABLE 采集_区域 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT
);

-- Stack names. Used by 026 ("Select [_Identify],叠次名称 as 叠次种类 From 采集_叠次种类", list).
CREATE TABLE 采集_叠次种类 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    叠次名称    TEXT
);

-- Section names. Used by 026 ("Select [_Identify],版面通称 as 版块种类 From 采集_版块种类", list).
CREATE TABLE 采集_版块种类 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    版面通称    TEXT
);

-- Publication forms. Used by 026 (login ComboList of _录入.发布形式, 候选值, 录入窗口).
CREATE TABLE 采集_发布形式 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    发布形式    TEXT
);

-- Customer origins. Used by 026 (候选值 来源地, 部门 form list).
CREATE TABLE 采集_来源地 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    来源地      TEXT
);

-- Colours. Used by 026 ("Select distinct 广告颜色 as 套色 From 采集_广告颜色" for 录入窗口).
CREATE TABLE 采集_广告颜色 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    广告颜色    TEXT
);

-- ============================================================================================
-- Users
-- ============================================================================================

-- Users and their rights. Login (026 UserCode.21.vb Click_8b6c92c4): "select Top 1 * from
-- [user_管理] where 用户名='…' and 密码='…'", then reads 媒体权限/行业权限/部门权限 (→ Vars
-- Mtqx/Hyqx/Bmqx through Menu_MH), 功能权限 (→ Gnqx, Menu_QX), 右键权限 (→ Yjqx, Menu_Yj).
-- Also 026 UserCode.2.2.vb (login ComboBox1 list sorted by [_Identify]), UserCode.6.vb (change
-- password: select + "Update User_管理 set 密码=…"), UserCode.21.vb (日志查询 user list); grid
-- 用户管理_Table2 (027_part) is bound to it.
-- Rights format: '' = everything (Menu_MH returns "1=1"; Menu_QX / Menu_Yj change nothing);
-- otherwise "v1;v2|v1;v2…" per level (媒体: 区域;媒体名称, 行业: 一级;二级;三级行业, 部门: 来源地;
-- 一级;二级;三级部门, 功能: tab;group;item texts, 右键: 列/行/单元格/选中区域;item texts).
CREATE TABLE user_管理 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    用户名      TEXT,
    密码        TEXT,
    用户组      TEXT,
    媒体权限    TEXT,
    行业权限    TEXT,
    部门权限    TEXT,
    功能权限    TEXT,
    右键权限    TEXT
);

-- User groups with default rights. Used by 027_part (DataColChanged 用户组: "Select top 1 * from
-- User_组 where 用户组='…'", copies the 5 rights), 026 (用户组 ComboList); grid 用户管理_Table1
-- (013_My) is bound to it.
CREATE TABLE user_组 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    用户组      TEXT,
    媒体权限    TEXT,
    行业权限    TEXT,
    部门权限    TEXT,
    功能权限    TEXT,
    右键权限    TEXT
);

-- Operation log, written by the global function UserRZ (005 AUSERRZ: "insert into User_日志(用户名,
-- 日期,操作内容) Values('user','<CONVERT(varchar,getdate(),120)>','text')"), called from 001 (退出系统),
-- 006, 016, 007, 026 (进入系统 …). Read by 026 日志查询 ("Select * from User_日志 where … order by
-- 用户名,日期" into 日志查询_Table1).
CREATE TABLE user_日志 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    用户名      TEXT,
    日期        DATETIME,
    操作内容    TEXT
);

-- ============================================================================================
-- Not strictly of 监测数据库
-- ============================================================================================

-- lssj: 021_part's DoubleClick runs "delete from lssj where 品牌=… and 一级行业=… and 二级行业=… and
-- 广告主=…" through Functions.Execute("Command"). In the tools program lssj is a table of source
-- "zsj" (014 UserCode.5.vb fills 品牌检查导入_Table1 from "YS_客户资料 A right join lssj B" on "zsj"),
-- and 024's ACOMMAND runs on "zsj"; but 005's ACOMMAND runs on 监测数据库. Which "Command" serves
-- depends on how the two global-code parts are merged, so the table is laid here too, harmlessly.
CREATE TABLE lssj (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    品牌        TEXT,
    一级行业    TEXT,
    二级行业    TEXT,
    广告主      TEXT
);

-- Web users, kept for the form table Web用户管理_Table1 (025_My computes the *sql columns from the
-- rights; 026 BeforeClose_be689192 deletes incomplete rows and saves). The code never names the
-- outer table: Tables.ini keeps the form table in this one.
CREATE TABLE web_用户 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    username    TEXT,
    password    TEXT,
    sh          BIT,
    mtqx        TEXT,
    hyqx        TEXT,
    dqqx        TEXT,
    mtqxsql     TEXT,
    hyqxsql     TEXT,
    dqqxsql     TEXT
);

-- seed
-- The administrator the code names: the ribbon item Guanli/User is disabled for every user not
-- named '管理员' (007 SelectTab_1709d291), and 日志查询 lists other users only for '管理员'
-- (026 AfterLoad_8f4f6505). The login compares the password as plain text inside the SQL
-- ("… and 密码='<typed text>'"), and 026 UserCode.6.vb changes it the same way, so it is kept plain.
-- Empty rights = full rights (see user_管理).
INSERT INTO user_管理 (用户名, 密码, 用户组, 媒体权限, 行业权限, 部门权限, 功能权限, 右键权限) VALUES ('管理员', 'admin', '', '', '', '', '', '');

-- Other outer data sources that SQL targets (ConnectionName / Fill data source other than 监测数据库):
-- lssj  Jet connection added at run time to an .xls workbook (sheets as [Name$]):
--       005 AFROMEXCEL ("select * from [Sheet$] where 1=2", "select * from [Sheet$]"),
--       024 ADCSJ (行业对照.xls, "select * from [<sheet>$]": 一级行业,二级行业,三级行业,新行业,新细类) and
--       024 AFROMEXCEL, 026 UserCode.8.vb (交流数据导入: [YS_叠版数据$], [YS_版面数据$], [YS_广告数据$],
--       "select min(日期) as A,max(日期) as B from [YS_叠版数据$]"), 026 UserCode.23.vb (导入叠版数据:
--       "select top 1 * from [叠版数据$]"); in 014 also an Access file (data.mdb, table 广告数据) and
--       行业对照.xls.
-- zsj   024 ACOMMAND (ConnectionName = "zsj"), 024 ADCSJ (Fill of the export, 珠三角 data), and 014
--       (导出图库 "select * from ys_广告数据 …", 品牌检查导入 YS_客户资料/lssj, and others).
-- gz    024 ADCSJ (Fill of the export, 高州 data), 014 UserCode.2.vb.
-- cx    014 only (电子报告, 媒体图片 queries on YS_版面数据/YS_叠版数据/ys_广告数据).
-- cnb   014 only (UserCode.8.vb Fill).
-- ""    the host's own tables: Fill("select * from {_品牌} where False", "", True) (007),
--       "select * from {_查询} where 1=2" (026), {图库} and {刊例价格} (014).

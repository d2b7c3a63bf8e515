-- Schema of the outer database "监测数据库" (a SQLite file, laid from this file when it is new, as are the
-- sources gz and zsj), and its seed. _Identify is the host's row key; dates are kept as ISO text.

-- Ad data

-- The ad records. _Locked is the row's lock flag, ID a 0/1 mark.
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

-- The page stack of a day (one row per page).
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

-- Pages per stack.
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

-- Customers: brands and advertisers (客户类型 '非代理'), agencies (客户类型 '代理', with 客户全称).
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

-- Brand ↔ department link.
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

-- Product names per brand.
CREATE TABLE ys_商品名称 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    品牌        TEXT,
    一级行业    TEXT,
    商品名称    TEXT
);

-- Related information per brand.
CREATE TABLE ys_关联信息 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    品牌        TEXT,
    一级行业    TEXT,
    二级行业    TEXT,
    关联信息    TEXT
);

-- Collection settings (采集_)

-- Monitored media.
CREATE TABLE 采集_媒体列表 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    媒体代码    TEXT,
    异型加收    DOUBLE,
    整版面积    DOUBLE,
    报型        TEXT
);

-- Page format per medium (size and area of one page).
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

-- Page-format names.
CREATE TABLE 采集_报型种类 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    报型        TEXT
);

-- Stacks per medium.
CREATE TABLE 采集_叠类 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    版面叠次    TEXT,
    叠次名称    TEXT,
    报型        TEXT
);

-- Page names per medium.
CREATE TABLE 采集_版类 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    版面名称    TEXT,
    版面通称    TEXT
);

-- Ad types per medium.
CREATE TABLE 采集_广告类型 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    广告类型    TEXT
);

-- Priced positions.
CREATE TABLE 采集_计价版位 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    价格体系    TEXT,
    广告类型    TEXT,
    计价版位    TEXT
);

-- Ad sizes per medium.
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

-- Price systems with validity period.
CREATE TABLE 采集_价格体系 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT,
    价格体系    TEXT,
    起          DATETIME,
    止          DATETIME
);

-- List prices; the 套色 value (黑白/套红/彩色/豪华) names the price column.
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

-- Discount and picture flag per industry and price system.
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

-- Industry tree.
CREATE TABLE 采集_行业列表 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    一级行业    TEXT,
    二级行业    TEXT,
    三级行业    TEXT,
    代码        INTEGER
);

-- Department tree.
CREATE TABLE 采集_部门 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    来源地      TEXT,
    一级部门    TEXT,
    二级部门    TEXT,
    三级部门    TEXT
);

-- Staff per department.
CREATE TABLE 采集_部门人员 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    来源地      TEXT,
    一级部门    TEXT,
    二级部门    TEXT,
    三级部门    TEXT,
    人员        TEXT
);

-- Regions.
CREATE TABLE 采集_区域 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT
);

-- Stack names.
CREATE TABLE 采集_叠次种类 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    叠次名称    TEXT
);

-- Section names.
CREATE TABLE 采集_版块种类 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    版面通称    TEXT
);

-- Publication forms.
CREATE TABLE 采集_发布形式 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    发布形式    TEXT
);

-- Customer origins.
CREATE TABLE 采集_来源地 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    来源地      TEXT
);

-- Colours.
CREATE TABLE 采集_广告颜色 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    广告颜色    TEXT
);

-- Users

-- Users and their rights: empty is every right, else "v1;v2|v1;v2…" per level (媒体: 区域;媒体名称,
-- 行业: 一级;二级;三级行业, 部门: 来源地;一级;二级;三级部门, 功能: tab;group;item texts, 右键:
-- 列/行/单元格/选中区域;item texts).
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

-- User groups with default rights.
CREATE TABLE user_组 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    用户组      TEXT,
    媒体权限    TEXT,
    行业权限    TEXT,
    部门权限    TEXT,
    功能权限    TEXT,
    右键权限    TEXT
);

-- Operation log.
CREATE TABLE user_日志 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    用户名      TEXT,
    日期        DATETIME,
    操作内容    TEXT
);

-- Other tables

-- The brands of an imported workbook being checked.
CREATE TABLE lssj (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    品牌        TEXT,
    一级行业    TEXT,
    二级行业    TEXT,
    广告主      TEXT
);

-- Web users and their rights.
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

-- The administrator, with every right.
INSERT INTO user_管理 (用户名, 密码, 用户组, 媒体权限, 行业权限, 部门权限, 功能权限, 右键权限) VALUES ('管理员', 'admin', '', '', '', '', '', '');


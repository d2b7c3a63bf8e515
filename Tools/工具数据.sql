-- Schema of the tools program's outer data sources cx, gz, zsj and cnb (SQLite files, one schema for the four,
-- laid when a source's file is new). _Identify is the host's row key; dates are kept as ISO text.

-- The ad records.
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
    主题词      TEXT,
    原稿图片    TEXT
);

-- The pages of a day's stacks.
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

-- Customers (zsj).
CREATE TABLE ys_客户资料 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    客户类型    TEXT,
    品牌        TEXT,
    一级行业    TEXT,
    二级行业    TEXT,
    广告主      TEXT
);

-- The monitored media (gz, zsj).
CREATE TABLE 采集_媒体列表 (
    _Identify   INTEGER PRIMARY KEY AUTOINCREMENT,
    区域        TEXT,
    媒体名称    TEXT
);

-- The events' pictures (cnb).
CREATE TABLE 活动 (
    id          INTEGER PRIMARY KEY AUTOINCREMENT,
    刊发日期    DATETIME,
    报社名称    TEXT,
    区域        TEXT,
    图片文件    TEXT
);

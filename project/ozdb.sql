-- Data source ozdb: the tables and views of the program. SQLite stands in for the Access database;
-- _Identify (autonumber key) and _SortKey are the host's system columns.
CREATE TABLE [OZON订单] (
  [_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL,
  [发货号] TEXT, [订单号] TEXT, [订单ID] TEXT, [SKU] TEXT, [平台SKU] TEXT, [商品名称] TEXT, [规格型号] TEXT,
  [颜色] TEXT, [单位] TEXT, [数量] INTEGER, [单价] REAL, [金额] REAL, [币种] TEXT, [商品摘要] TEXT,
  [平台状态] TEXT, [状态说明] TEXT, [订单状态] TEXT, [履约方式] TEXT, [跟踪号] TEXT, [发货方式] TEXT,
  [承运商] TEXT, [仓库] TEXT, [下单时间] DATETIME, [发货截止] DATETIME, [收件人] TEXT, [电话] TEXT,
  [城市] TEXT, [地址] TEXT, [取消原因] TEXT, [同步时间] DATETIME, [备注] TEXT, [店铺] TEXT, [图片] TEXT,
  [发运单号] TEXT);
CREATE TABLE [出入库记录] (
  [_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL,
  [单据类型] TEXT, [来源ID] INTEGER, [来源单号] TEXT, [单据日期] DATETIME, [SKU] TEXT, [商品名称] TEXT,
  [规格型号] TEXT, [单位] TEXT, [入库数量] REAL, [出库数量] REAL, [单价] REAL, [金额] REAL, [备注] TEXT);
CREATE TABLE [库存台账] (
  [_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL,
  [单据日期] DATETIME, [单据类型] TEXT, [SKU] TEXT, [单据号码] TEXT, [商品名称] TEXT, [规格型号] TEXT,
  [单位] TEXT, [入库数量] REAL, [出库数量] REAL, [结存数量] REAL, [备注] TEXT);
CREATE TABLE [商品档案] (
  [_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL,
  [SKU] TEXT, [商品名称] TEXT, [规格型号] TEXT, [单位] TEXT, [商品分类] TEXT, [状态] TEXT, [创建日期] DATETIME);
CREATE TABLE [采购订单] (
  [_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL,
  [采购单号] TEXT, [采购日期] DATETIME, [交货日期] DATETIME, [SKU] TEXT, [商品名称] TEXT, [规格型号] TEXT,
  [单位] TEXT, [数量] REAL, [单价] REAL, [金额] REAL, [供应商] TEXT, [订单状态] TEXT);
CREATE TABLE [盘点单] (
  [_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL,
  [盘点日期] DATETIME, [状态] TEXT, [SKU] TEXT, [商品名称] TEXT, [规格型号] TEXT, [单位] TEXT, [单价] REAL,
  [账面数量] REAL, [盘点数量] REAL, [盈亏数量] REAL, [金额] REAL);
CREATE TABLE [店铺管理] (
  [_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL,
  [ozonname] TEXT, [ClientId] TEXT, [ApiKey] TEXT);
CREATE TABLE [用户管理] (
  [_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL,
  [用户姓名] TEXT, [用户密码] TEXT, [发运人] TEXT, [发运人电话] TEXT, [公司名称] TEXT);
CREATE TABLE [OZON状态映射] (
  [_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL,
  [ozon状态] TEXT, [本地状态] TEXT);
CREATE TABLE [OZON同步日志] (
  [_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL,
  [同步时间] DATETIME, [开始日期] DATETIME, [结束日期] DATETIME, [履约方式] TEXT, [状态筛选] TEXT,
  [拉取条数] INTEGER, [耗时秒] REAL, [结果] TEXT, [说明] TEXT);
-- Stock on hand per SKU: receipts minus issues.
CREATE VIEW [仓库结存量] AS
  SELECT r.[SKU] AS [SKU],
    (SELECT p.[商品名称] FROM [商品档案] p WHERE p.[SKU] = r.[SKU] LIMIT 1) AS [商品名称],
    (SELECT p.[规格型号] FROM [商品档案] p WHERE p.[SKU] = r.[SKU] LIMIT 1) AS [规格型号],
    (SELECT p.[单位] FROM [商品档案] p WHERE p.[SKU] = r.[SKU] LIMIT 1) AS [单位],
    SUM(IFNULL(r.[入库数量], 0)) - SUM(IFNULL(r.[出库数量], 0)) AS [结存数量]
  FROM [出入库记录] r WHERE r.[SKU] IS NOT NULL GROUP BY r.[SKU];
-- Material requirements per product: stock, open purchase orders and open OZON orders.
CREATE VIEW [物料分析表] AS
  SELECT [sku], [商品名称], [规格型号], [单位], [结存数量], [采购在途], [订单数量],
    MAX([订单数量] - [结存数量] - [采购在途], 0) AS [缺货数量],
    MAX([订单数量] - [结存数量] - [采购在途], 0) AS [计划数量],
    [结存数量] + [采购在途] - [订单数量] AS [可用数量], '' AS [备注]
  FROM (SELECT p.[SKU] AS [sku], p.[商品名称] AS [商品名称], p.[规格型号] AS [规格型号], p.[单位] AS [单位],
      IFNULL((SELECT SUM(IFNULL(r.[入库数量], 0)) - SUM(IFNULL(r.[出库数量], 0)) FROM [出入库记录] r WHERE r.[SKU] = p.[SKU]), 0) AS [结存数量],
      IFNULL((SELECT SUM(o.[数量]) FROM [采购订单] o WHERE o.[SKU] = p.[SKU] AND o.[订单状态] = '未入库'), 0) AS [采购在途],
      IFNULL((SELECT SUM(z.[数量]) FROM [OZON订单] z WHERE z.[SKU] = p.[SKU] AND z.[订单状态] IN ('等待备货', '等待打包', '已打包')), 0) AS [订单数量]
    FROM [商品档案] p WHERE p.[SKU] IS NOT NULL);

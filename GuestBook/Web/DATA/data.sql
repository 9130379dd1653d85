-- The main site's database: messages (留言) and the one row of settings (设置).
CREATE TABLE 留言 (
  ID INTEGER PRIMARY KEY AUTOINCREMENT, IP TEXT, QQ TEXT, 标题 TEXT, 回复 TEXT, 内容 TEXT,
  时间 DATETIME DEFAULT (datetime('now','localtime')),
  头像 TEXT, 信箱 TEXT, 性别 TEXT, 主页 TEXT, 作者 TEXT);
CREATE TABLE 设置 (
  标题 TEXT, 表格前景 TEXT, 发贴间隔 INTEGER, 公告 TEXT, 回复内容 TEXT, 留言长度 INTEGER, 留言内容 TEXT,
  每页留言数 INTEGER, 密码 TEXT, 名称 TEXT, 时间栏 TEXT, 首页 TEXT, 信箱 TEXT, 允许HTML BIT, 允许查看IP BIT, 站长 TEXT);
INSERT INTO 设置 VALUES ('#000000', '#EEECF2', 30, '欢迎光临，请文明留言。', '#0099CC', 1024, '#336600',
  5, 'guestbook', '我的留言本', '#000000', 'http://localhost/', 'admin@example.com', 0, 1, 'admin');

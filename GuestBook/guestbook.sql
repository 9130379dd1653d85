-- The root site's database (DbPath in Web.config): table guestbook; Reply stays empty until the admin replies.
CREATE TABLE guestbook (ID INTEGER PRIMARY KEY AUTOINCREMENT, Author TEXT, Title TEXT, Content TEXT,
  QQ TEXT, Email TEXT, Url TEXT, PostTime DATETIME, Reply TEXT);
INSERT INTO guestbook (Author, Title, Content, QQ, Email, Url, PostTime) VALUES
  ('小王', '你好', '第一次来，留个言。', '12345678', 'wang@example.com', 'http://localhost/wang/', '2026-01-01 09:00:00'),
  ('小李', '路过', '路过看看。', '', 'li@example.com', '', '2026-01-02 09:00:00'),
  ('小张', '建议', '希望多更新。', '23456789', '', 'http://localhost/zhang/', '2026-01-03 09:00:00'),
  ('小赵', '支持', '支持一下！', '', '', '', '2026-01-04 09:00:00'),
  ('小钱', '问好', '大家好。', '34567890', 'qian@example.com', '', '2026-01-05 09:00:00'),
  ('小孙', '提问', '请问怎么联系站长？', '', 'sun@example.com', '', '2026-01-06 09:00:00'),
  ('小周', '新年快乐', '祝大家新年快乐！', '45678901', '', 'http://localhost/zhou/', '2026-01-07 09:00:00');

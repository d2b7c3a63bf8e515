-- Schema of the outer database "监测数据库" (SQLite), laid when its file is first opened.
CREATE TABLE user_管理 (用户名 TEXT, 密码 TEXT);

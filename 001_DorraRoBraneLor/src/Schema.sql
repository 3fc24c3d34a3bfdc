CREATE TABLE Template (TemplateID INTEGER PRIMARY KEY, TemplateContent TEXT);

INSERT INTO Template VALUES (1, '<html>[Main]<h1>模版示例</h1><div>{Text}</div>[/Main]</html>');

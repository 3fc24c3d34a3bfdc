INSERT INTO Template VALUES (1, '[Main]<h1>首页</h1>[/Main][Foot]<p>{LFG}SoltaNor{RFG}</p>[/Foot]', '[Main]<h1>列表</h1>[/Main]');

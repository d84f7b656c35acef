var response = Helper.SendHttpGet("http://localhost/status");
Helper.Wait(100);

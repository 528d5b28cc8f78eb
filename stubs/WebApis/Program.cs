// Stands in for the outside web APIs that the libraries call. One program on 127.0.0.1 serves
// each of them by host name (HTTPS on 443, names and certificate set up by start.sh) or, for
// Solnonex, on its own plain HTTP port. Each API lives in its own file with a static Map method.
var app = WebApplication.CreateBuilder(args).Build();

Brimezo.Map(app);
Solnonex.Map(app);
Super.Map(app);
MySoft.Map(app);
Gai.Map(app);

app.Run();

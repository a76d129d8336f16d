// Stand-in for the Ministry of Finance's schema server (www.mf.gov.pl), which this machine can't reach.
// JPKdll's ValidateJpkVAT2Xml downloads its schema through HttpClient, which honours http_proxy: with
// http_proxy=http://127.0.0.1:8099 the request arrives here. A GET is answered with the file of this folder
// that the last segment of the request's path names, anything else with 404.
var app = WebApplication.Create(args);

app.MapGet("/{**path}", (HttpContext context) =>
{
    string file = Path.Combine(AppContext.BaseDirectory, Path.GetFileName(context.Request.Path.Value ?? ""));
    return File.Exists(file) ? Results.File(file, "application/xml") : Results.NotFound();
});

app.Run("http://127.0.0.1:8099");

/*
 * Starts a generic host whose only hosted service is Worker.
 */
using MpsDeviceProcessor;

var builder = Host.CreateApplicationBuilder(args);
builder.Services.AddHostedService<Worker>();
builder.Build().Run();

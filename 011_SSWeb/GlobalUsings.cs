// The pages reach the configuration types through these namespaces without naming them in each file.
global using RalveLia.Config;
global using RalveLia.Config.ConfigFiles;
global using RalveLia.Config.SEO;

global using Belvevan;

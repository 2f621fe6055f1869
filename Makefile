# make test: starts the local MariaDB where needed (db/start.sh), resets its database, builds and
# runs all tests. make example: builds and runs the example program.
export LANG := de_DE.UTF-8
export MONO_IOMAP := all
export MONO_REGISTRY_PATH := $(CURDIR)/stubs/registry
export DOTNET_CLI_UI_LANGUAGE := en
export DOTNET_CLI_TELEMETRY_OPTOUT := 1

test:
	db/start.sh reset
	dotnet test tests

example:
	db/start.sh
	dotnet build example
	mono example/bin/Debug/net48/Example.exe

.PHONY: test example

# make test: builds the stand-ins, the library, the example and the tests, then runs the tests.
# make example ARGS='point write PatientID=123': runs the example against the stand-in.
BUILD := $(CURDIR)/build
CARD ?= $(BUILD)/card.txt
DEVICES ?= COM1,COM2,COM3,SN0001
# The runs: the stand-in for PosCrw.dll, memory below 2 GiB as in the x86 process, a Japanese
# culture for SearchedChar, and an X display for the dialogs (Xvfb when none is set).
# The tests use a card file of their own.
run = env LD_LIBRARY_PATH=$(BUILD) LD_PRELOAD=$(BUILD)/liblowmem.so LANG=ja_JP.UTF-8 \
	POSCRW_DEVICES=$(DEVICES) POSCRW_CARD=$(1) $(if $(DISPLAY),,xvfb-run -a)

.PHONY: all stubs build test example clean

all: build

stubs: $(BUILD)/libPosCrw.so $(BUILD)/liblowmem.so

$(BUILD)/libPosCrw.so: stubs/PosCrw/PosCrw.c
	mkdir -p $(BUILD)
	gcc -shared -fPIC -O2 -Wall -o $@ $<

$(BUILD)/liblowmem.so: stubs/PosCrw/lowmem.c
	mkdir -p $(BUILD)
	gcc -shared -fPIC -O2 -Wall -o $@ $< -ldl -lpthread

build: stubs
	dotnet build example/Example.vbproj
	dotnet build tests/CardReaderWriter.Tests.vbproj

test: build
	$(call run,$(BUILD)/test-card.txt) dotnet test tests/CardReaderWriter.Tests.vbproj --no-build

example: stubs
	dotnet build example/Example.vbproj
	test -e $(CARD) || : > $(CARD)
	$(call run,$(CARD)) mono example/bin/Debug/net48/Example.exe $(ARGS)

clean:
	rm -rf $(BUILD) src/bin src/obj example/bin example/obj tests/bin tests/obj

#!/bin/bash
# Builds SELDARIO and the WPF program and runs their tests.
set -e
cd "$(dirname "$0")"

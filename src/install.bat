#!/bin/sh
:; echo "install.bat $1: stand-in, no Windows service manager on this machine" >> install.log; exit 0
@echo off
rem Installs (/i) or removes (/u) the update service that runs from this folder. Instance.SetName
rem and Instance.SetPath rewrite the two "set" lines below. The first two lines let sh run this
rem file as a stand-in where there is no Windows service manager.
setlocal
cd /d "%~dp0"
set svcName="Galmelio Mais - Update Service"
set svcFullPath="C:\Program Files\GalmelioUpdater\GalmelioUpdater.Service.exe"
if /i "%1"=="/i" goto install
if /i "%1"=="/u" goto uninstall
echo Usage: install.bat /i ^| /u
exit /b 1
:install
sc create %svcName% binPath= %svcFullPath% start= auto
sc start %svcName%
exit /b %errorlevel%
:uninstall
sc stop %svcName%
sc delete %svcName%
exit /b %errorlevel%

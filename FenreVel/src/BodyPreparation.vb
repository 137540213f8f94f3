Option Strict On
